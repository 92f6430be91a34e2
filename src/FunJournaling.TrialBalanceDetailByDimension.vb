Imports AWFMSMainBase
Imports AWFMSMain

Partial Public Class FunJournaling
    Inherits SvcHBill

    ''' <summary>
    ''' Builds a trial-balance table broken down by account item, currency and five dimension keys
    ''' (cost center, object, department, section, employee). It pairs opening sums from
    ''' FinMonthlyCloseDetail with period sums from FinVoucherFee lines whose voucher has VOverFlag
    ''' = 1. Each pairing runs as three queries over one join text: groups on both sides,
    ''' voucher-only groups and close-only groups. Subtotals per FinItemType follow the same
    ''' three-way split. All rows are then sorted by FinFeeTypeNo into a fresh table, and
    ''' per-currency total rows are appended after the sort. The caller's qqsql and qmsql fragments
    ''' are pasted into every close-detail and every voucher WHERE clause respectively.
    ''' </summary>
    Function getYEdetailFZ(qqsql As String, qmsql As String) As DataTable
        Dim sortedTable As DataTable
        ' Every column is added without a type, so each one is a String column. The numbers
        ' written below are stored as text. The later "< 0" tests and the negations convert them
        ' back through late binding, which only compiles under Option Strict Off.
        Dim nwdg = New DataTable
        nwdg.Columns.Add("FinFeeTypeNo")
        nwdg.Columns.Add("FeTypeNoName")
        nwdg.Columns.Add("CreditDebitType")
        nwdg.Columns.Add("CurrencyType")
        nwdg.Columns.Add("kmqqyb")
        nwdg.Columns.Add("kmqqbwb")
        nwdg.Columns.Add("bqjfyb")
        nwdg.Columns.Add("bqjfbwb")
        nwdg.Columns.Add("bqdfyb")
        nwdg.Columns.Add("bqdfbwb")
        nwdg.Columns.Add("CreditDebitTypes")
        nwdg.Columns.Add("kmqmyb")
        nwdg.Columns.Add("kmqmbwb")
        nwdg.Columns.Add("PROFITCENTERNAMEC")
        nwdg.Columns.Add("OBJECTNAMEC")
        nwdg.Columns.Add("DEPARTMENTNAMEC")
        nwdg.Columns.Add("SECTIONNAMEC")
        nwdg.Columns.Add("EMPLOYEENAMEC")
        nwdg.Columns.Add("FinItemProjectType")
        Dim sql = ""


        ' Subquery a sums opening amounts per item, item direction (FinItemCDType), currency and
        ' dimension keys. a11 and a33 sum CloseInitOrgAmt and CloseInitAmt over rows with
        ' CloseFinItemDRType = 0; a22 and a44 sum them over all other rows.
        sql = "select * from ( select CloseFinItem a1,MTFinItem.FinItemCDType CloseFinItemDRTypes,CloseCurrency,sum(case when CloseFinItemDRType=0 then  CloseInitOrgAmt else 0 end) a11,"
        sql = sql + "  sum(case when CloseFinItemDRType=0 then   0  else CloseInitOrgAmt end) a22,sum(case when CloseFinItemDRType=0 then  CloseInitAmt else 0 end) a33,"
        sql = sql + "  sum(case when CloseFinItemDRType=0 then   0  else CloseInitAmt end) a44,sum(CloseInitOrgAmt)a2,sum(CloseInitAmt)a3,sum(CloseFinOrgAmt)a4,sum(CloseFinAmt)a5,"
        sql = sql + "  CloseCostCenter,CloseObject,CloseDepartment,CloseSession,CloseUser,FinItemProjectFlag,VOUCOSTCENTERNO.PROFITCENTERNAMEC,VOUOBJECTNO.OBJECTNAMEC,"
        sql = sql + "  VOUDEPARTMENTNO.DEPARTMENTNAMEC,VOUSESSIONNO.SECTIONNAMEC,VOUUSERNO.EMPLOYEENAMEC  from  FinMonthlyCloseDetail  left  join MTFinItem on  CloseFinItem = FinItemNo "
        sql = sql + "   left join  MTPROFITCENTER AS VOUCOSTCENTERNO  on  FinMonthlyCloseDetail.CloseCostCenter = VOUCOSTCENTERNO.PROFITCENTERNO  "
        sql = sql + "   left join MTOBJECT AS VOUOBJECTNO on  FinMonthlyCloseDetail.CloseObject = VOUOBJECTNO.OBJECTNO  "
        sql = sql + "   left join MTDEPARTMENT AS VOUDEPARTMENTNO on  FinMonthlyCloseDetail.CloseDepartment=VOUDEPARTMENTNO.DEPARTMENTNO  "
        sql = sql + "   left join  MTSECTION AS VOUSESSIONNO on FinMonthlyCloseDetail.CloseSession = VOUSESSIONNO.SECTIONNO "
        ' qqsql is appended straight after "where 1=1", so it must be empty or start with a
        ' connector such as " and ". The same fragment is reused in the subtotal query
        ' (FinMonthlyCloseDetail, MTFinItem) and the total query (FinMonthlyCloseDetail alone).
        ' Any column it names must therefore resolve in all of those FROM lists.
        sql = sql + "   left join MTEMPLOYEE AS VOUUSERNO on FinMonthlyCloseDetail.CloseUser = VOUUSERNO.EMPLOYEENO   where   1=1 " & qqsql
        sql = sql + "   group by CloseFinItem,FinItemCDType,CloseCurrency,CloseCostCenter,CloseObject,CloseDepartment,CloseSession,"
        sql = sql + "    CloseUser,FinItemProjectFlag,VOUCOSTCENTERNO.PROFITCENTERNAMEC,VOUOBJECTNO.OBJECTNAMEC,VOUDEPARTMENTNO.DEPARTMENTNAMEC,VOUSESSIONNO.SECTIONNAMEC,VOUUSERNO.EMPLOYEENAMEC )a "
        ' Subquery b groups voucher lines by item, currency and the same dimension keys. borrow
        ' and loan sum VouDebitFee and VouCreditFee; lastborrow and lastloan sum FeeAmount on
        ' lines with CreditDebitType 0 and 1. The dimension names are aliased (prname, pbjname and
        ' so on) so they do not collide with a's plain-named columns under select *.
        sql = sql + "  right join (select FinFeeTypeNo b1, MTFinItem.FinItemNameC namec,MTFinItem.FinItemCDType  CreditDebitTypes,CurrencyType,SUM(VouDebitFee) borrow,"
        sql = sql + "  SUM((case when CreditDebitType=0 then FeeAmount else 0 end)) lastborrow,SUM(VouCreditFee) loan ,SUM((case when CreditDebitType=1 then FeeAmount else 0 end)) lastloan,VouCostCenterNo,VouObjectNo,VouDepartmentNo,VouSessionNo,VouUserNo,FinItemProjectFlag, VOUCOSTCENTERNO.PROFITCENTERNAMEC prname,"
        sql = sql + "  VOUOBJECTNO.OBJECTNAMEC pbjname,VOUDEPARTMENTNO.DEPARTMENTNAMEC depname,VOUSESSIONNO.SECTIONNAMEC sessionname,VOUUSERNO.EMPLOYEENAMEC  empname  "
        sql = sql + "  from    FinVoucherFee  left join  MTFinItem on FinFeeTypeNo = FinItemNo left join  finvoucher on finvoucherfee.voucherid =finvoucher.voucherid "
        sql = sql + "  left join  MTPROFITCENTER AS VOUCOSTCENTERNO on  FINVOUCHERFEE.VOUCOSTCENTERNO = VOUCOSTCENTERNO.PROFITCENTERNO  "
        sql = sql + "  left join MTOBJECT AS VOUOBJECTNO on  FINVOUCHERFEE.VOUOBJECTNO = VOUOBJECTNO.OBJECTNO  "
        sql = sql + "  left join MTDEPARTMENT AS VOUDEPARTMENTNO on FINVOUCHERFEE.VOUDEPARTMENTNO = VOUDEPARTMENTNO.DEPARTMENTNO "
        sql = sql + "  left join MTSECTION AS VOUSESSIONNO on   FINVOUCHERFEE.VOUSESSIONNO = VOUSESSIONNO.SECTIONNO "
        sql = sql + "  left join MTEMPLOYEE AS VOUUSERNO on FINVOUCHERFEE.VOUUSERNO = VOUUSERNO.EMPLOYEENO  "
        ' Only lines of vouchers with VOverFlag = 1 are counted. qmsql follows with the same
        ' connector rule as qqsql. It must also resolve against FinVoucherFee and finvoucher
        ' alone, as used in the total queries.
        sql = sql + "    where  finvoucher.VOverFlag =1  " & qmsql
        sql = sql + "     group by FinFeeTypeNo,CurrencyType,FinItemCDType,MTFinItem.FinItemNameC,VouCostCenterNo,VouObjectNo,VouDepartmentNo,VouSessionNo,VouUserNo,FinItemProjectFlag,VOUCOSTCENTERNO.PROFITCENTERNAMEC,VOUOBJECTNO.OBJECTNAMEC,VOUDEPARTMENTNO.DEPARTMENTNAMEC,VOUSESSIONNO.SECTIONNAMEC,VOUUSERNO.EMPLOYEENAMEC )b "
        ' Two groups match only when item, currency and all five dimension keys are equal. A NULL
        ' key never compares equal, so a group with one falls into the unmatched queries on each
        ' side rather than into this one.
        sql = sql + "     on a.a1=b.b1 and a.CloseCurrency=b.CurrencyType and a.CloseCostCenter=b.VouCostCenterNo  and a.CloseDepartment=b.VouDepartmentNo and a.CloseSession =b.VouSessionNo and a.CloseUser =b.VouUserNo  and a.CloseObject =b.VouObjectNo"

        ' Because of the right join, keeping rows where a.a1 is not null leaves only groups
        ' present on both sides. The same text is rerun below with a.a1 is null, and again as a
        ' left join with b.b1 is null. If the service returns Nothing, the block is skipped.
        Dim dt = G_objService.DB_ExecSelectSQLTable(sql & "  where a.a1 is not null", False)
        If dt IsNot Nothing Then

            If dt.Rows.Count > 0 Then
                For i As Integer = 0 To dt.Rows.Count - 1
                    Dim dr = nwdg.NewRow()
                    dr("FinFeeTypeNo") = dt.Rows(i)("b1").ToString()
                    dr("FeTypeNoName") = dt.Rows(i)("namec").ToString()
                    ' Both direction columns start as the item's own direction from Getcdt.
                    ' CreditDebitType may later flip to describe the opening balance, and
                    ' CreditDebitTypes to describe the closing balance.
                    dr("CreditDebitType") = Getcdt(dt.Rows(i)("CreditDebitTypes").ToString())
                    dr("CreditDebitTypes") = Getcdt(dt.Rows(i)("CreditDebitTypes").ToString())
                    dr("CurrencyType") = GetCurr(dt.Rows(i)("CurrencyType").ToString())
                    ' The opening balance is taken on the item's own side. For "借" items it is the
                    ' type-0 sums minus the other sums; for any other direction it is the reverse.
                    ' The strings are subtracted through late binding, which yields a Double.
                    If dr("CreditDebitType") = "借" Then
                        dr("kmqqyb") = dt.Rows(i)("a11").ToString() - dt.Rows(i)("a22").ToString()
                        dr("kmqqbwb") = dt.Rows(i)("a33").ToString() - dt.Rows(i)("a44").ToString()

                    Else
                        dr("kmqqyb") = dt.Rows(i)("a22").ToString() - dt.Rows(i)("a11").ToString()
                        dr("kmqqbwb") = dt.Rows(i)("a44").ToString() - dt.Rows(i)("a33").ToString()

                    End If

                    ' The sign check looks only at kmqqbwb. When it is negative, both opening
                    ' amounts are negated and the opening direction flips. For example, a "借" item
                    ' with a33 = 500 and a44 = 800 gives -300, stored as 300 with CreditDebitType
                    ' "贷". A zero kmqqbwb never flips, even if kmqqyb is negative.
                    If dr("kmqqbwb") < 0 Then
                        dr("kmqqyb") = 0 - dr("kmqqyb")
                        dr("kmqqbwb") = 0 - dr("kmqqbwb")
                        ' The flip tests the item's own direction again, not dr's current value.
                        ' The result is therefore always the side opposite the item's own.
                        If Getcdt(dt.Rows(i)("CreditDebitTypes").ToString()) = "借" Then
                            dr("CreditDebitType") = "贷"

                        Else
                            dr("CreditDebitType") = "借"
                        End If
                    End If

                    ' Period columns are copied as returned. bqjfyb and bqdfyb take the FeeAmount
                    ' sums split by CreditDebitType; bqjfbwb and bqdfbwb take the VouDebitFee and
                    ' VouCreditFee sums.
                    dr("bqjfyb") = dt.Rows(i)("lastborrow").ToString()
                    dr("bqjfbwb") = dt.Rows(i)("borrow").ToString()
                    dr("bqdfyb") = dt.Rows(i)("lastloan").ToString()
                    dr("bqdfbwb") = dt.Rows(i)("loan").ToString()

                    ' The closing balance is recomputed from the raw opening sums, so the opening
                    ' flip above does not affect it. It is the own-side opening plus own-side
                    ' period activity minus opposite-side period activity.
                    If Getcdt(dt.Rows(i)("CreditDebitTypes").ToString()) = "借" Then
                        ' Example for a "借" item: a33 - a44 = -300, borrow = 200 and loan = 50
                        ' give kmqmbwb = -150. The check below turns that into 150 with
                        ' CreditDebitTypes "贷". Val turns the empty text of a NULL period sum into
                        ' 0.
                        dr("kmqmyb") = Val(dt.Rows(i)("a11").ToString() - dt.Rows(i)("a22").ToString()) + Val(dt.Rows(i)("lastborrow").ToString()) - Val(dt.Rows(i)("lastloan").ToString())
                        dr("kmqmbwb") = Val(dt.Rows(i)("a33").ToString() - dt.Rows(i)("a44").ToString()) + Val(dt.Rows(i)("borrow").ToString()) - Val(dt.Rows(i)("loan").ToString())


                        ' A negative closing kmqmbwb negates both closing amounts and flips only
                        ' CreditDebitTypes. The opening direction set above is left as it is.
                        If dr("kmqmbwb") < 0 Then
                            dr("kmqmyb") = 0 - dr("kmqmyb")
                            dr("kmqmbwb") = 0 - dr("kmqmbwb")
                            dr("CreditDebitTypes") = "贷"

                        End If

                    Else
                        ' Mirror of the "借" branch for all other directions. Here the balance is
                        ' the opening from the other side plus lastloan/loan minus
                        ' lastborrow/borrow, and it flips to "借" when negative.
                        dr("kmqmyb") = Val(dt.Rows(i)("a22").ToString() - dt.Rows(i)("a11").ToString()) + Val(dt.Rows(i)("lastloan").ToString()) - Val(dt.Rows(i)("lastborrow").ToString())
                        dr("kmqmbwb") = Val(dt.Rows(i)("a44").ToString() - dt.Rows(i)("a33").ToString()) + Val(dt.Rows(i)("loan").ToString()) - Val(dt.Rows(i)("borrow").ToString())
                        If dr("kmqmbwb") < 0 Then
                            dr("kmqmyb") = 0 - dr("kmqmyb")
                            dr("kmqmbwb") = 0 - dr("kmqmbwb")
                            dr("CreditDebitTypes") = "借"

                        End If
                    End If

                    ' Dimension names are read from a's columns, which are the only ones carrying
                    ' the plain names because b's copies are aliased.
                    dr("PROFITCENTERNAMEC") = dt.Rows(i)("PROFITCENTERNAMEC").ToString()
                    dr("OBJECTNAMEC") = dt.Rows(i)("OBJECTNAMEC").ToString()
                    dr("DEPARTMENTNAMEC") = dt.Rows(i)("DEPARTMENTNAMEC").ToString()
                    dr("SECTIONNAMEC") = dt.Rows(i)("SECTIONNAMEC").ToString()
                    dr("EMPLOYEENAMEC") = dt.Rows(i)("EMPLOYEENAMEC").ToString()
                    dr("FinItemProjectType") = dt.Rows(i)("FinItemProjectFlag").ToString()
                    nwdg.Rows.Add(dr)
                Next
            End If

        End If

        ' The same join text is rebuilt so it can be rerun for groups that appear only in the
        ' vouchers.
        sql = "select * from ( select CloseFinItem a1,MTFinItem.FinItemCDType CloseFinItemDRTypes,CloseCurrency,sum(case when CloseFinItemDRType=0 then  CloseInitOrgAmt else 0 end) a11,"
        sql = sql + "  sum(case when CloseFinItemDRType=0 then   0  else CloseInitOrgAmt end) a22,sum(case when CloseFinItemDRType=0 then  CloseInitAmt else 0 end) a33,"
        sql = sql + "  sum(case when CloseFinItemDRType=0 then   0  else CloseInitAmt end) a44,sum(CloseInitOrgAmt)a2,sum(CloseInitAmt)a3,sum(CloseFinOrgAmt)a4,sum(CloseFinAmt)a5,"
        sql = sql + "  CloseCostCenter,CloseObject,CloseDepartment,CloseSession,CloseUser,FinItemProjectFlag,VOUCOSTCENTERNO.PROFITCENTERNAMEC,VOUOBJECTNO.OBJECTNAMEC,"
        sql = sql + "  VOUDEPARTMENTNO.DEPARTMENTNAMEC,VOUSESSIONNO.SECTIONNAMEC,VOUUSERNO.EMPLOYEENAMEC  from  FinMonthlyCloseDetail  left  join MTFinItem on  CloseFinItem = FinItemNo "
        sql = sql + "   left join  MTPROFITCENTER AS VOUCOSTCENTERNO  on  FinMonthlyCloseDetail.CloseCostCenter = VOUCOSTCENTERNO.PROFITCENTERNO  "
        sql = sql + "   left join MTOBJECT AS VOUOBJECTNO on  FinMonthlyCloseDetail.CloseObject = VOUOBJECTNO.OBJECTNO  "
        sql = sql + "   left join MTDEPARTMENT AS VOUDEPARTMENTNO on  FinMonthlyCloseDetail.CloseDepartment=VOUDEPARTMENTNO.DEPARTMENTNO  "
        sql = sql + "   left join  MTSECTION AS VOUSESSIONNO on FinMonthlyCloseDetail.CloseSession = VOUSESSIONNO.SECTIONNO "
        sql = sql + "   left join MTEMPLOYEE AS VOUUSERNO on FinMonthlyCloseDetail.CloseUser = VOUUSERNO.EMPLOYEENO   where 1=1  " & qqsql
        sql = sql + "   group by CloseFinItem,FinItemCDType,CloseCurrency,CloseCostCenter,CloseObject,CloseDepartment,CloseSession,"
        sql = sql + "    CloseUser,FinItemProjectFlag,VOUCOSTCENTERNO.PROFITCENTERNAMEC,VOUOBJECTNO.OBJECTNAMEC,VOUDEPARTMENTNO.DEPARTMENTNAMEC,VOUSESSIONNO.SECTIONNAMEC,VOUUSERNO.EMPLOYEENAMEC )a "
        sql = sql + "  right join (select FinFeeTypeNo b1, MTFinItem.FinItemNameC namec,MTFinItem.FinItemCDType  CreditDebitTypes,CurrencyType,SUM(VouDebitFee) borrow,"
        sql = sql + "  SUM((case when CreditDebitType=0 then FeeAmount else 0 end)) lastborrow,SUM(VouCreditFee) loan ,SUM((case when CreditDebitType=1 then FeeAmount else 0 end)) lastloan,VouCostCenterNo,VouObjectNo,VouDepartmentNo,VouSessionNo,VouUserNo,FinItemProjectFlag, VOUCOSTCENTERNO.PROFITCENTERNAMEC prname,"
        sql = sql + "  VOUOBJECTNO.OBJECTNAMEC pbjname,VOUDEPARTMENTNO.DEPARTMENTNAMEC depname,VOUSESSIONNO.SECTIONNAMEC sessionname,VOUUSERNO.EMPLOYEENAMEC  empname  "
        sql = sql + "  from    FinVoucherFee  left join  MTFinItem on FinFeeTypeNo = FinItemNo left join  finvoucher on finvoucherfee.voucherid =finvoucher.voucherid "
        sql = sql + "  left join  MTPROFITCENTER AS VOUCOSTCENTERNO on  FINVOUCHERFEE.VOUCOSTCENTERNO = VOUCOSTCENTERNO.PROFITCENTERNO  "
        sql = sql + "  left join MTOBJECT AS VOUOBJECTNO on  FINVOUCHERFEE.VOUOBJECTNO = VOUOBJECTNO.OBJECTNO  "
        sql = sql + "  left join MTDEPARTMENT AS VOUDEPARTMENTNO on FINVOUCHERFEE.VOUDEPARTMENTNO = VOUDEPARTMENTNO.DEPARTMENTNO "
        sql = sql + "  left join MTSECTION AS VOUSESSIONNO on   FINVOUCHERFEE.VOUSESSIONNO = VOUSESSIONNO.SECTIONNO "
        sql = sql + "  left join MTEMPLOYEE AS VOUUSERNO on FINVOUCHERFEE.VOUUSERNO = VOUUSERNO.EMPLOYEENO  "
        sql = sql + "    where  finvoucher.VOverFlag =1  " & qmsql
        sql = sql + "     group by FinFeeTypeNo,CurrencyType,FinItemCDType,MTFinItem.FinItemNameC,VouCostCenterNo,VouObjectNo,VouDepartmentNo,VouSessionNo,VouUserNo,FinItemProjectFlag,VOUCOSTCENTERNO.PROFITCENTERNAMEC,VOUOBJECTNO.OBJECTNAMEC,VOUDEPARTMENTNO.DEPARTMENTNAMEC,VOUSESSIONNO.SECTIONNAMEC,VOUUSERNO.EMPLOYEENAMEC )b "
        sql = sql + "     on a.a1=b.b1 and a.CloseCurrency=b.CurrencyType and a.CloseCostCenter=b.VouCostCenterNo  and a.CloseDepartment=b.VouDepartmentNo and a.CloseSession =b.VouSessionNo and a.CloseUser =b.VouUserNo  and a.CloseObject =b.VouObjectNo"
        ' Keeping rows where a.a1 is null leaves right-joined voucher groups with no matching
        ' close-detail group. Every column from a is NULL in these rows.
        dt = G_objService.DB_ExecSelectSQLTable(sql & "  where a.a1 is null", False)
        If dt IsNot Nothing Then
            If dt.Rows.Count > 0 Then
                For i As Integer = 0 To dt.Rows.Count - 1
                    Dim dr = nwdg.NewRow()
                    dr("FinFeeTypeNo") = dt.Rows(i)("b1").ToString()
                    dr("FeTypeNoName") = dt.Rows(i)("namec").ToString()
                    dr("CreditDebitType") = Getcdt(dt.Rows(i)("CreditDebitTypes").ToString())
                    dr("CreditDebitTypes") = Getcdt(dt.Rows(i)("CreditDebitTypes").ToString())
                    dr("CurrencyType") = GetCurr(dt.Rows(i)("CurrencyType").ToString())
                    ' These groups have no opening amounts, so the opening is 0 and the closing
                    ' balance is just the period net on the item's side.
                    dr("kmqqyb") = 0
                    dr("kmqqbwb") = 0
                    dr("bqjfyb") = dt.Rows(i)("lastborrow").ToString()
                    dr("bqjfbwb") = dt.Rows(i)("borrow").ToString()
                    dr("bqdfyb") = dt.Rows(i)("lastloan").ToString()
                    dr("bqdfbwb") = dt.Rows(i)("loan").ToString()
                    If Getcdt(dt.Rows(i)("CreditDebitTypes").ToString()) = "借" Then
                        ' For example, a "借" item with borrow 0 and loan 120 gives kmqmbwb = -120,
                        ' stored as 120 with CreditDebitTypes "贷". CreditDebitType keeps the
                        ' item's direction because the opening is zero.
                        dr("kmqmyb") = Val(dt.Rows(i)("lastborrow").ToString()) - Val(dt.Rows(i)("lastloan").ToString())
                        dr("kmqmbwb") = Val(dt.Rows(i)("borrow").ToString()) - Val(dt.Rows(i)("loan").ToString())
                        If dr("kmqmbwb") < 0 Then
                            dr("kmqmyb") = 0 - dr("kmqmyb")
                            dr("kmqmbwb") = 0 - dr("kmqmbwb")
                            dr("CreditDebitTypes") = "贷"
                        End If
                    Else
                        dr("kmqmyb") = Val(dt.Rows(i)("lastloan").ToString()) - Val(dt.Rows(i)("lastborrow").ToString())
                        dr("kmqmbwb") = Val(dt.Rows(i)("loan").ToString()) - Val(dt.Rows(i)("borrow").ToString())
                        If dr("kmqmbwb") < 0 Then
                            dr("kmqmyb") = 0 - dr("kmqmyb")
                            dr("kmqmbwb") = 0 - dr("kmqmbwb")
                            dr("CreditDebitTypes") = "借"
                        End If
                    End If
                    ' Names come from b's aliases because a's plain-named columns are NULL in this
                    ' result.
                    dr("PROFITCENTERNAMEC") = dt.Rows(i)("prname").ToString()
                    dr("OBJECTNAMEC") = dt.Rows(i)("pbjname").ToString()
                    dr("DEPARTMENTNAMEC") = dt.Rows(i)("depname").ToString()
                    dr("SECTIONNAMEC") = dt.Rows(i)("sessionname").ToString()
                    dr("EMPLOYEENAMEC") = dt.Rows(i)("empname").ToString()
                    ' FinItemProjectFlag appears once from a and once from b under select *. b's
                    ' copy is read under FinItemProjectFlag1, the suffixed name the result table
                    ' gives the second one, because a's copy is NULL here.
                    dr("FinItemProjectType") = dt.Rows(i)("FinItemProjectFlag1").ToString()
                    nwdg.Rows.Add(dr)
                Next
            End If
        End If
        ' The third pass makes the outer join a left join and adds one more MTFinItem join on
        ' a.a1. This gives close-only groups an item name (finitemNameC), since b's namec is NULL
        ' for them.
        sql = "select * from ( select CloseFinItem a1,MTFinItem.FinItemCDType CloseFinItemDRTypes,CloseCurrency,sum(case when CloseFinItemDRType=0 then  CloseInitOrgAmt else 0 end) a11,"
        sql = sql + "  sum(case when CloseFinItemDRType=0 then   0  else CloseInitOrgAmt end) a22,sum(case when CloseFinItemDRType=0 then  CloseInitAmt else 0 end) a33,"
        sql = sql + "  sum(case when CloseFinItemDRType=0 then   0  else CloseInitAmt end) a44,sum(CloseInitOrgAmt)a2,sum(CloseInitAmt)a3,sum(CloseFinOrgAmt)a4,sum(CloseFinAmt)a5,"
        sql = sql + "  CloseCostCenter,CloseObject,CloseDepartment,CloseSession,CloseUser,FinItemProjectFlag,VOUCOSTCENTERNO.PROFITCENTERNAMEC,VOUOBJECTNO.OBJECTNAMEC,"
        sql = sql + "  VOUDEPARTMENTNO.DEPARTMENTNAMEC,VOUSESSIONNO.SECTIONNAMEC,VOUUSERNO.EMPLOYEENAMEC  from  FinMonthlyCloseDetail  left  join MTFinItem on  CloseFinItem = FinItemNo "
        sql = sql + "   left join  MTPROFITCENTER AS VOUCOSTCENTERNO  on  FinMonthlyCloseDetail.CloseCostCenter = VOUCOSTCENTERNO.PROFITCENTERNO  "
        sql = sql + "   left join MTOBJECT AS VOUOBJECTNO on  FinMonthlyCloseDetail.CloseObject = VOUOBJECTNO.OBJECTNO  "
        sql = sql + "   left join MTDEPARTMENT AS VOUDEPARTMENTNO on  FinMonthlyCloseDetail.CloseDepartment=VOUDEPARTMENTNO.DEPARTMENTNO  "
        sql = sql + "   left join  MTSECTION AS VOUSESSIONNO on FinMonthlyCloseDetail.CloseSession = VOUSESSIONNO.SECTIONNO "
        sql = sql + "   left join MTEMPLOYEE AS VOUUSERNO on FinMonthlyCloseDetail.CloseUser = VOUUSERNO.EMPLOYEENO   where  1=1 " & qqsql
        sql = sql + "   group by CloseFinItem,FinItemCDType,CloseCurrency,CloseCostCenter,CloseObject,CloseDepartment,CloseSession,"
        sql = sql + "    CloseUser,FinItemProjectFlag,VOUCOSTCENTERNO.PROFITCENTERNAMEC,VOUOBJECTNO.OBJECTNAMEC,VOUDEPARTMENTNO.DEPARTMENTNAMEC,VOUSESSIONNO.SECTIONNAMEC,VOUUSERNO.EMPLOYEENAMEC )a "
        sql = sql + "  left join (select FinFeeTypeNo b1, MTFinItem.FinItemNameC namec,MTFinItem.FinItemCDType  CreditDebitTypes,CurrencyType,SUM(VouDebitFee) borrow,"
        sql = sql + "  SUM((case when CreditDebitType=0 then FeeAmount else 0 end)) lastborrow,SUM(VouCreditFee) loan ,SUM((case when CreditDebitType=1 then FeeAmount else 0 end)) lastloan,VouCostCenterNo,VouObjectNo,VouDepartmentNo,VouSessionNo,VouUserNo,FinItemProjectFlag, VOUCOSTCENTERNO.PROFITCENTERNAMEC prname,"
        sql = sql + "  VOUOBJECTNO.OBJECTNAMEC pbjname,VOUDEPARTMENTNO.DEPARTMENTNAMEC depname,VOUSESSIONNO.SECTIONNAMEC sessionname,VOUUSERNO.EMPLOYEENAMEC  empname  "
        sql = sql + "  from    FinVoucherFee  left join  MTFinItem on FinFeeTypeNo = FinItemNo left join  finvoucher on finvoucherfee.voucherid =finvoucher.voucherid "
        sql = sql + "  left join  MTPROFITCENTER AS VOUCOSTCENTERNO on  FINVOUCHERFEE.VOUCOSTCENTERNO = VOUCOSTCENTERNO.PROFITCENTERNO  "
        sql = sql + "  left join MTOBJECT AS VOUOBJECTNO on  FINVOUCHERFEE.VOUOBJECTNO = VOUOBJECTNO.OBJECTNO  "
        sql = sql + "  left join MTDEPARTMENT AS VOUDEPARTMENTNO on FINVOUCHERFEE.VOUDEPARTMENTNO = VOUDEPARTMENTNO.DEPARTMENTNO "
        sql = sql + "  left join MTSECTION AS VOUSESSIONNO on   FINVOUCHERFEE.VOUSESSIONNO = VOUSESSIONNO.SECTIONNO "
        sql = sql + "  left join MTEMPLOYEE AS VOUUSERNO on FINVOUCHERFEE.VOUUSERNO = VOUUSERNO.EMPLOYEENO  "
        sql = sql + "    where  finvoucher.VOverFlag =1  " & qmsql
        sql = sql + "     group by FinFeeTypeNo,CurrencyType,FinItemCDType,MTFinItem.FinItemNameC,VouCostCenterNo,VouObjectNo,VouDepartmentNo,VouSessionNo,VouUserNo,FinItemProjectFlag,VOUCOSTCENTERNO.PROFITCENTERNAMEC,VOUOBJECTNO.OBJECTNAMEC,VOUDEPARTMENTNO.DEPARTMENTNAMEC,VOUSESSIONNO.SECTIONNAMEC,VOUUSERNO.EMPLOYEENAMEC )b "
        sql = sql + "     on a.a1=b.b1 and a.CloseCurrency=b.CurrencyType and a.CloseCostCenter=b.VouCostCenterNo  and a.CloseDepartment=b.VouDepartmentNo and a.CloseSession =b.VouSessionNo and a.CloseUser =b.VouUserNo  and a.CloseObject =b.VouObjectNo left join mtfinitem on MTFinItem.FinItemNo=a.a1"
        ' Keeping rows where b.b1 is null leaves close-detail groups with no voucher lines.
        ' Identity, direction and currency therefore come from a's columns (a1,
        ' CloseFinItemDRTypes, CloseCurrency).
        dt = G_objService.DB_ExecSelectSQLTable(sql & "  where b.b1 is null", False)
        If dt IsNot Nothing Then
            If dt.Rows.Count > 0 Then
                For i As Integer = 0 To dt.Rows.Count - 1
                    Dim dr = nwdg.NewRow()
                    dr("FinFeeTypeNo") = dt.Rows(i)("a1").ToString()
                    dr("FeTypeNoName") = dt.Rows(i)("finitemNameC").ToString()
                    dr("CreditDebitType") = Getcdt(dt.Rows(i)("CloseFinItemDRTypes").ToString())
                    dr("CreditDebitTypes") = Getcdt(dt.Rows(i)("CloseFinItemDRTypes").ToString())
                    dr("CurrencyType") = GetCurr(dt.Rows(i)("CloseCurrency").ToString())
                    ' With no period activity, closing equals opening. Both pairs are computed
                    ' from the same sums on the item's side.
                    If dr("CreditDebitType") = "借" Then
                        dr("kmqqyb") = dt.Rows(i)("a11").ToString() - dt.Rows(i)("a22").ToString()
                        dr("kmqqbwb") = dt.Rows(i)("a33").ToString() - dt.Rows(i)("a44").ToString()
                        dr("kmqmyb") = dt.Rows(i)("a11").ToString() - dt.Rows(i)("a22").ToString()
                        dr("kmqmbwb") = dt.Rows(i)("a33").ToString() - dt.Rows(i)("a44").ToString()
                    Else
                        dr("kmqqyb") = dt.Rows(i)("a22").ToString() - dt.Rows(i)("a11").ToString()
                        dr("kmqqbwb") = dt.Rows(i)("a44").ToString() - dt.Rows(i)("a33").ToString()
                        dr("kmqmyb") = dt.Rows(i)("a22").ToString() - dt.Rows(i)("a11").ToString()
                        dr("kmqmbwb") = dt.Rows(i)("a44").ToString() - dt.Rows(i)("a33").ToString()
                    End If
                    ' These groups have no voucher lines, so all four period columns are zero.
                    dr("bqjfyb") = 0
                    dr("bqjfbwb") = 0
                    dr("bqdfyb") = 0
                    dr("bqdfbwb") = 0
                    ' One kmqqbwb check flips all four amounts and both direction columns
                    ' together, which keeps opening and closing identical. For example, a non-"借"
                    ' item with a44 - a33 = -80 ends as 80 in both pairs, marked "借".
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
                    dr("PROFITCENTERNAMEC") = dt.Rows(i)("PROFITCENTERNAMEC").ToString()
                    dr("OBJECTNAMEC") = dt.Rows(i)("OBJECTNAMEC").ToString()
                    dr("DEPARTMENTNAMEC") = dt.Rows(i)("DEPARTMENTNAMEC").ToString()
                    dr("SECTIONNAMEC") = dt.Rows(i)("SECTIONNAMEC").ToString()
                    dr("EMPLOYEENAMEC") = dt.Rows(i)("EMPLOYEENAMEC").ToString()
                    dr("FinItemProjectType") = dt.Rows(i)("FinItemProjectFlag").ToString()
                    nwdg.Rows.Add(dr)
                Next
            End If
        End If

        '三级科目汇总
        sql = "select (case b.FinItemType when 0 then 1999999 when 1 then 2999999  when 2 then 3999999  when 3 then 4999999 else 5999999 end) typeNo,* from (select FinItemType,CloseCurrency,sum(case when CloseFinItemDRType=0 then  CloseInitOrgAmt else 0 end) a1,sum(case when CloseFinItemDRType=0 then   0  else CloseInitOrgAmt end) a2,sum(case when CloseFinItemDRType=0 then  CloseInitAmt else 0 end) a3,sum(case when CloseFinItemDRType=0 then   0  else CloseInitAmt end) a4 from FinMonthlyCloseDetail,MTFinItem where CloseFinItem =FinItemNo  " & qqsql
        sql = sql & "group by FinItemType,CloseCurrency)a right join (select FinItemType,CurrencyType,SUM(VouDebitFee) borrow,SUM((case when CreditDebitType=0 then FeeAmount else 0 end)) lastborrow,SUM(VouCreditFee) loan ,"
        sql = sql & " SUM((case when CreditDebitType=1 then FeeAmount else 0 end)) lastloan from FinVoucherFee ,MTFinItem ,finvoucher where FinFeeTypeNo = FinItemNo  and finvoucher.voucherID=finvoucherfee.voucherID and finvoucher.VOverFlag =1 " & qmsql
        sql = sql & " group by FinItemType,CurrencyType)b on a.FinItemType=b.FinItemType  and a.CloseCurrency=b.CurrencyType"
        ' This pass keeps types found in both close detail and vouchers. The same text is rerun
        ' below with a.FinItemType is null to get the voucher-only types.
        dt = G_objService.DB_ExecSelectSQLTable(sql & "  where a.FinItemType is not null", False)
        If dt IsNot Nothing Then
            If dt.Rows.Count > 0 Then
                For i As Integer = 0 To dt.Rows.Count - 1
                    Dim dr = nwdg.NewRow()
                    dr("FinFeeTypeNo") = dt.Rows(i)("typeNo").ToString()
                    dr("FeTypeNoName") = ""
                    dr("CreditDebitType") = ""
                    dr("CreditDebitTypes") = ""
                    dr("CurrencyType") = GetCurr(dt.Rows(i)("CurrencyType").ToString())

                    ' Subtotal rows carry no direction. The opening is always the type-0 sums
                    ' minus the others, and a negative kmqqbwb only makes both amounts positive.
                    ' Both direction columns stay empty.
                    dr("kmqqyb") = dt.Rows(i)("a1").ToString() - dt.Rows(i)("a2").ToString()
                    dr("kmqqbwb") = dt.Rows(i)("a3").ToString() - dt.Rows(i)("a4").ToString()
                    If dr("kmqqbwb") < 0 Then
                        dr("kmqqyb") = 0 - dr("kmqqyb")
                        dr("kmqqbwb") = 0 - dr("kmqqbwb")

                    End If
                    dr("bqjfyb") = dt.Rows(i)("lastborrow").ToString()
                    dr("bqjfbwb") = dt.Rows(i)("borrow").ToString()
                    dr("bqdfyb") = dt.Rows(i)("lastloan").ToString()
                    dr("bqdfbwb") = dt.Rows(i)("loan").ToString()

                    ' Closing = opening net + lastborrow/borrow - lastloan/loan. For example, a3 =
                    ' 1000, a4 = 400, borrow = 300 and loan = 100 give 800.
                    dr("kmqmyb") = Val(dt.Rows(i)("a1").ToString() - dt.Rows(i)("a2").ToString()) + Val(dt.Rows(i)("lastborrow").ToString()) - Val(dt.Rows(i)("lastloan").ToString())
                    dr("kmqmbwb") = Val(dt.Rows(i)("a3").ToString() - dt.Rows(i)("a4").ToString()) + Val(dt.Rows(i)("borrow").ToString()) - Val(dt.Rows(i)("loan").ToString())
                    If dr("kmqmbwb") < 0 Then
                        dr("kmqmyb") = 0 - dr("kmqmyb")
                        dr("kmqmbwb") = 0 - dr("kmqmbwb")

                    End If
                    dr("PROFITCENTERNAMEC") = ""
                    dr("OBJECTNAMEC") = ""
                    dr("DEPARTMENTNAMEC") = ""
                    dr("SECTIONNAMEC") = ""
                    dr("EMPLOYEENAMEC") = ""
                    dr("FinItemProjectType") = ""
                    nwdg.Rows.Add(dr)
                Next
            End If
        End If
        ' Rerunning the right-join text with a.FinItemType is null yields types that have voucher
        ' lines but no close detail. Their opening is 0 and their closing is the period net.
        dt = G_objService.DB_ExecSelectSQLTable(sql & "  where a.FinItemType is  null", False)
        If dt IsNot Nothing Then
            If dt.Rows.Count > 0 Then
                For i As Integer = 0 To dt.Rows.Count - 1
                    Dim dr = nwdg.NewRow()
                    dr("FinFeeTypeNo") = dt.Rows(i)("typeNo").ToString()
                    dr("FeTypeNoName") = ""
                    dr("CreditDebitType") = ""
                    dr("CreditDebitTypes") = ""
                    dr("CurrencyType") = GetCurr(dt.Rows(i)("CurrencyType").ToString())
                    dr("kmqqyb") = 0
                    dr("kmqqbwb") = 0
                    dr("bqjfyb") = dt.Rows(i)("lastborrow").ToString()
                    dr("bqjfbwb") = dt.Rows(i)("borrow").ToString()
                    dr("bqdfyb") = dt.Rows(i)("lastloan").ToString()
                    dr("bqdfbwb") = dt.Rows(i)("loan").ToString()


                    dr("kmqmyb") = Val(dt.Rows(i)("lastborrow").ToString()) - Val(dt.Rows(i)("lastloan").ToString())
                    dr("kmqmbwb") = Val(dt.Rows(i)("borrow").ToString()) - Val(dt.Rows(i)("loan").ToString())
                    If dr("kmqmbwb") < 0 Then
                        dr("kmqmyb") = 0 - dr("kmqmyb")
                        dr("kmqmbwb") = 0 - dr("kmqmbwb")

                    End If
                    dr("PROFITCENTERNAMEC") = ""
                    dr("OBJECTNAMEC") = ""
                    dr("DEPARTMENTNAMEC") = ""
                    dr("SECTIONNAMEC") = ""
                    dr("EMPLOYEENAMEC") = ""
                    dr("FinItemProjectType") = ""
                    nwdg.Rows.Add(dr)
                Next
            End If
        End If

        ' Close-only types come from a left join with b.FinItemType null. The CASE reads
        ' a.FinItemType and the currency comes from CloseCurrency, because b is NULL here. typeNo
        ' is a string literal in this query, but it lands in the same text column.
        sql = "select (case a.FinItemType when 0 then '1999999' when 1 then '2999999'  when 2 then '3999999'  when 3 then '4999999' else '5999999' end) typeNo,* from (select FinItemType,CloseCurrency,sum(case when CloseFinItemDRType=0 then  CloseInitOrgAmt else 0 end) a1,sum(case when CloseFinItemDRType=0 then   0  else CloseInitOrgAmt end) a2,sum(case when CloseFinItemDRType=0 then  CloseInitAmt else 0 end) a3,sum(case when CloseFinItemDRType=0 then   0  else CloseInitAmt end) a4  from FinMonthlyCloseDetail,MTFinItem where CloseFinItem =FinItemNo  " & qqsql
        sql = sql & "group by FinItemType,CloseCurrency)a left join (select FinItemType,CurrencyType,SUM(VouDebitFee) borrow,SUM((case when CreditDebitType=0 then FeeAmount else 0 end)) lastborrow,SUM(VouCreditFee) loan ,"
        sql = sql & " SUM((case when CreditDebitType=1 then FeeAmount else 0 end)) lastloan from FinVoucherFee,MTFinItem  ,finvoucher where FinFeeTypeNo = FinItemNo  and finvoucher.voucherID=finvoucherfee.voucherID and finvoucher.VOverFlag =1 " & qmsql
        sql = sql & " group by FinItemType,CurrencyType)b on a.FinItemType=b.FinItemType  and a.CloseCurrency=b.CurrencyType"
        dt = G_objService.DB_ExecSelectSQLTable(sql & "    where b.FinItemType is  null", False)
        If dt IsNot Nothing Then
            If dt.Rows.Count > 0 Then
                For i As Integer = 0 To dt.Rows.Count - 1
                    Dim dr = nwdg.NewRow()
                    dr("FinFeeTypeNo") = dt.Rows(i)("typeNo").ToString()
                    dr("FeTypeNoName") = ""
                    dr("CreditDebitType") = ""
                    dr("CreditDebitTypes") = ""
                    dr("CurrencyType") = GetCurr(dt.Rows(i)("CloseCurrency").ToString())

                    ' These types have no period activity, so closing repeats opening and a single
                    ' kmqqbwb check negates all four amounts.
                    dr("kmqqyb") = dt.Rows(i)("a1").ToString() - dt.Rows(i)("a2").ToString()
                    dr("kmqqbwb") = Val(dt.Rows(i)("a3").ToString() - dt.Rows(i)("a4").ToString())
                    dr("bqjfyb") = 0
                    dr("bqjfbwb") = 0
                    dr("bqdfyb") = 0
                    dr("bqdfbwb") = 0

                    dr("kmqmyb") = Val(dt.Rows(i)("a1").ToString() - dt.Rows(i)("a2").ToString())
                    dr("kmqmbwb") = Val(dt.Rows(i)("a3").ToString() - dt.Rows(i)("a4").ToString())
                    If dr("kmqqbwb") < 0 Then
                        dr("kmqqyb") = 0 - dr("kmqqyb")
                        dr("kmqqbwb") = 0 - dr("kmqqbwb")
                        dr("kmqmyb") = 0 - dr("kmqmyb")
                        dr("kmqmbwb") = 0 - dr("kmqmbwb")
                    End If


                    dr("PROFITCENTERNAMEC") = ""
                    dr("OBJECTNAMEC") = ""
                    dr("DEPARTMENTNAMEC") = ""
                    dr("SECTIONNAMEC") = ""
                    dr("EMPLOYEENAMEC") = ""
                    dr("FinItemProjectType") = ""
                    nwdg.Rows.Add(dr)
                Next

            End If
        End If


        ' Rows are ordered by the value G_objService.SB_MyTrim returns for FinFeeTypeNo. Item rows
        ' and typeNo subtotal rows are placed by that one key.
        Dim sortnwdg = From dg1 In nwdg Order By G_objService.SB_MyTrim(dg1.Field(Of String)("FinFeeTypeNo"))
        ' Clone copies only the schema, giving an empty table with the same 19 columns. Each
        ' sorted row is copied value by value because a DataRow owned by nwdg cannot be added to
        ' another table.
        sortedTable = nwdg.Clone
        sortnwdg.ToList.ForEach(Sub(sourceRow As DataRow)
                                    Dim newRow As DataRow
                                    newRow = sortedTable.NewRow()
                                    For Each clValue As DataColumn In sourceRow.Table.Columns
                                        newRow(clValue.ColumnName) = sourceRow(clValue.ColumnName)
                                    Next
                                    sortedTable.Rows.Add(newRow)
                                End Sub)
        ' Currency totals are added after the sort and only when some item or subtotal row exists,
        ' so they always come last. With no rows, the empty clone is returned as it is.
        If sortedTable.Rows.Count > 0 Then


            '汇总行
            sql = "select  * from  ( select CloseCurrency,sum(case when CloseFinItemDRType=0 then  CloseInitOrgAmt else 0 end) a1,sum(case when CloseFinItemDRType=0 then   0  else CloseInitOrgAmt end) a2,sum(case when CloseFinItemDRType=0 then  CloseInitAmt else 0 end) a3,sum(case when CloseFinItemDRType=0 then   0  else CloseInitAmt end) a4  from FinMonthlyCloseDetail where 1=1 " & qqsql
            sql = sql & " group by CloseCurrency)a right join (select CurrencyType,SUM(VouDebitFee) borrow,SUM((case when CreditDebitType=0 then FeeAmount else 0 end)) lastborrow,SUM(VouCreditFee) loan ,"
            sql = sql & "SUM((case when CreditDebitType=1 then FeeAmount else 0 end)) lastloan from FinVoucherFee ,finvoucher where  finvoucher.voucherID=finvoucherfee.voucherID and finvoucher.VOverFlag =1 " & qmsql
            sql = sql & " group by CurrencyType)b on a.CloseCurrency=b.CurrencyType "


            dt = G_objService.DB_ExecSelectSQLTable(sql & "  where   a.CloseCurrency is not null", False)
            If dt IsNot Nothing Then
                If dt.Rows.Count > 0 Then
                    For i As Integer = 0 To dt.Rows.Count - 1
                        Dim dr = sortedTable.NewRow()
                        ' The label is the GetCurr text followed by "合计". A currency's total row
                        ' therefore carries text, not an item number, in its first column.
                        dr("FinFeeTypeNo") = GetCurr(dt.Rows(i)("CurrencyType").ToString()) & "合计"
                        dr("FeTypeNoName") = ""
                        dr("CreditDebitType") = ""
                        dr("CreditDebitTypes") = ""
                        dr("CurrencyType") = GetCurr(dt.Rows(i)("CurrencyType").ToString())

                        ' Totals are formatted as "0.00" text. The "< 0" check that follows
                        ' converts that text back to a number.
                        dr("kmqqyb") = Format(Val(dt.Rows(i)("a1").ToString() - dt.Rows(i)("a2").ToString()), "0.00")
                        dr("kmqqbwb") = Format(Val(dt.Rows(i)("a3").ToString() - dt.Rows(i)("a4").ToString()), "0.00")
                        If dr("kmqqbwb") < 0 Then
                            dr("kmqqyb") = 0 - dr("kmqqyb")
                            dr("kmqqbwb") = 0 - dr("kmqqbwb")

                        End If
                        dr("bqjfyb") = Format(Val(dt.Rows(i)("lastborrow").ToString()), "0.00")
                        dr("bqjfbwb") = Format(Val(dt.Rows(i)("borrow").ToString()), "0.00")
                        dr("bqdfyb") = Format(Val(dt.Rows(i)("lastloan").ToString()), "0.00")
                        dr("bqdfbwb") = Format(Val(dt.Rows(i)("loan").ToString()), "0.00")

                        ' The closing total uses the subtotal formula: opening net plus
                        ' lastborrow/borrow minus lastloan/loan.
                        dr("kmqmyb") = Val(dt.Rows(i)("a1").ToString() - dt.Rows(i)("a2").ToString()) + Val(dt.Rows(i)("lastborrow").ToString()) - Val(dt.Rows(i)("lastloan").ToString())
                        dr("kmqmbwb") = Val(dt.Rows(i)("a3").ToString() - dt.Rows(i)("a4").ToString()) + Val(dt.Rows(i)("borrow").ToString()) - Val(dt.Rows(i)("loan").ToString())
                        If dr("kmqmbwb") < 0 Then
                            dr("kmqmyb") = 0 - dr("kmqmyb")
                            dr("kmqmbwb") = 0 - dr("kmqmbwb")

                        End If
                        dr("PROFITCENTERNAMEC") = ""
                        dr("OBJECTNAMEC") = ""
                        dr("DEPARTMENTNAMEC") = ""
                        dr("SECTIONNAMEC") = ""
                        dr("EMPLOYEENAMEC") = ""
                        dr("FinItemProjectType") = ""
                        sortedTable.Rows.Add(dr)
                    Next
                End If
            End If
            ' Currencies with voucher lines but no close detail. Their opening is shown as 0.00
            ' and their closing is the period net.
            dt = G_objService.DB_ExecSelectSQLTable(sql & "  where a.CloseCurrency is  null", False)
            If dt IsNot Nothing Then
                If dt.Rows.Count > 0 Then
                    For i As Integer = 0 To dt.Rows.Count - 1
                        Dim dr = sortedTable.NewRow()
                        dr("FinFeeTypeNo") = GetCurr(dt.Rows(i)("CurrencyType").ToString()) & "合计"
                        dr("FeTypeNoName") = ""
                        dr("CreditDebitType") = ""
                        dr("CreditDebitTypes") = ""
                        dr("CurrencyType") = GetCurr(dt.Rows(i)("CurrencyType").ToString())
                        dr("kmqqyb") = Format(0, "0.00")
                        dr("kmqqbwb") = Format(0, "0.00")
                        dr("bqjfyb") = Format(Val(dt.Rows(i)("lastborrow").ToString()), "0.00")
                        dr("bqjfbwb") = Format(Val(dt.Rows(i)("borrow").ToString()), "0.00")
                        dr("bqdfyb") = Format(Val(dt.Rows(i)("lastloan").ToString()), "0.00")
                        dr("bqdfbwb") = Format(Val(dt.Rows(i)("loan").ToString()), "0.00")

                        dr("kmqmyb") = Format(Val(dt.Rows(i)("lastborrow").ToString()) - Val(dt.Rows(i)("lastloan").ToString()), "0.00")
                        dr("kmqmbwb") = Format(Val(dt.Rows(i)("borrow").ToString()) - Val(dt.Rows(i)("loan").ToString()), "0.00")
                        If dr("kmqmbwb") < 0 Then
                            dr("kmqmyb") = 0 - dr("kmqmyb")
                            dr("kmqmbwb") = 0 - dr("kmqmbwb")

                        End If
                        dr("PROFITCENTERNAMEC") = ""
                        dr("OBJECTNAMEC") = ""
                        dr("DEPARTMENTNAMEC") = ""
                        dr("SECTIONNAMEC") = ""
                        dr("EMPLOYEENAMEC") = ""
                        dr("FinItemProjectType") = ""
                        sortedTable.Rows.Add(dr)
                    Next
                End If
            End If

            ' A left join of the same two subqueries, filtered on b.CurrencyType null, picks
            ' currencies that have close detail but no voucher lines.
            sql = "select  * from  ( select CloseCurrency,sum(case when CloseFinItemDRType=0 then  CloseInitOrgAmt else 0 end) a1,sum(case when CloseFinItemDRType=0 then   0  else CloseInitOrgAmt end) a2,sum(case when CloseFinItemDRType=0 then  CloseInitAmt else 0 end) a3,sum(case when CloseFinItemDRType=0 then   0  else CloseInitAmt end) a4  from FinMonthlyCloseDetail where 1=1 " & qqsql
            sql = sql & " group by CloseCurrency)a left join (select CurrencyType,SUM(VouDebitFee) borrow,SUM((case when CreditDebitType=0 then FeeAmount else 0 end)) lastborrow,"
            sql = sql & " SUM(VouCreditFee) loan ,SUM((case when CreditDebitType=1 then FeeAmount else 0 end)) lastloan from FinVoucherFee,finvoucher where finvoucher.voucherID=finvoucherfee.voucherID and finvoucher.VOverFlag =1 " & qmsql
            sql = sql & " group by CurrencyType)b on a.CloseCurrency=b.CurrencyType "


            dt = G_objService.DB_ExecSelectSQLTable(sql & "    where  b.CurrencyType is  null", False)
            If dt IsNot Nothing Then
                If dt.Rows.Count > 0 Then
                    For i As Integer = 0 To dt.Rows.Count - 1
                        Dim dr = sortedTable.NewRow()
                        ' The currency is read from CloseCurrency because b's CurrencyType is NULL
                        ' in these rows.
                        dr("FinFeeTypeNo") = GetCurr(dt.Rows(i)("CloseCurrency").ToString()) & "合计"
                        dr("FeTypeNoName") = ""
                        dr("CreditDebitType") = ""
                        dr("CreditDebitTypes") = ""
                        dr("CurrencyType") = GetCurr(dt.Rows(i)("CloseCurrency").ToString())
                        dr("kmqqyb") = Format(Val(dt.Rows(i)("a1").ToString() - dt.Rows(i)("a2").ToString()), "0.00")
                        dr("kmqqbwb") = Format(Val(dt.Rows(i)("a3").ToString() - dt.Rows(i)("a4").ToString()), "0.00")
                        dr("bqjfyb") = Format(0, "0.00")
                        dr("bqjfbwb") = Format(0, "0.00")
                        dr("bqdfyb") = Format(0, "0.00")
                        dr("bqdfbwb") = Format(0, "0.00")

                        dr("kmqmyb") = Format(Val(dt.Rows(i)("a1").ToString() - dt.Rows(i)("a2").ToString()), "0.00")
                        dr("kmqmbwb") = Format(Val(dt.Rows(i)("a3").ToString() - dt.Rows(i)("a4").ToString()), "0.00")
                        ' Opening and closing are equal here, so the single kmqqbwb check negates
                        ' both pairs together.
                        If dr("kmqqbwb") < 0 Then
                            dr("kmqqyb") = 0 - dr("kmqqyb")
                            dr("kmqqbwb") = 0 - dr("kmqqbwb")
                            dr("kmqmyb") = 0 - dr("kmqmyb")
                            dr("kmqmbwb") = 0 - dr("kmqmbwb")

                        End If
                        dr("PROFITCENTERNAMEC") = ""
                        dr("OBJECTNAMEC") = ""
                        dr("DEPARTMENTNAMEC") = ""
                        dr("SECTIONNAMEC") = ""
                        dr("EMPLOYEENAMEC") = ""
                        dr("FinItemProjectType") = ""
                        sortedTable.Rows.Add(dr)
                    Next

                End If
            End If
        End If

        ' The returned table is never Nothing. It is at least the empty clone, even when every
        ' query returns Nothing or no rows.
        Return sortedTable
    End Function


End Class
