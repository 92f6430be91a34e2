Imports AWSysBase.CommFun
Imports AWFMSMainBase.DataService
Imports AWSvcMain.DataService

Partial Public Class FunJournaling
    Inherits AWFMSMainBase.SvcHBill

    ''' <summary>
    ''' Returns one table of opening balances, period debit and credit sums and closing balances. It
    ''' works at three levels: per four-character item code and currency, then per item type and
    ''' currency, then per currency. Each level pairs an aggregate of FinMonthlyCloseDetail,
    ''' filtered by qqsql, with an aggregate of vouchers whose VOverFlag is 1, filtered by qmsql.
    ''' Separate queries handle keys found on both sides, only on the voucher side and only on the
    ''' close side, so no key is dropped by an outer join. Item and type rows are built in dtmz with
    ''' a direction from Getcdt or from a fixed per-type map, and negative amounts are turned
    ''' positive so the direction column carries the side. Those rows are then sorted into a copy,
    ''' and currency totals are appended after them only when some item or type row exists.
    ''' </summary>
    Public Function getYE(ByVal qqsql As String, ByVal qmsql As String) As DataTable
        ' Working table for item and type rows before sorting. Every column is added by name only,
        ' so each has the String data type: numbers are stored as text, and tests such as
        ' dr("kmqqbwb") < 0 rely on Visual Basic late binding to turn that text back into a
        ' number.
        Dim dtmz As DataTable = New DataTable()
        dtmz.Columns.Add("FinFeeTypeNo")
        dtmz.Columns.Add("FeTypeNoName")
        dtmz.Columns.Add("CreditDebitType")
        dtmz.Columns.Add("CurrencyType")
        dtmz.Columns.Add("kmqqyb")
        dtmz.Columns.Add("kmqqbwb")
        dtmz.Columns.Add("bqjfyb")
        dtmz.Columns.Add("bqjfbwb")
        dtmz.Columns.Add("bqdfyb")
        dtmz.Columns.Add("bqdfbwb")
        dtmz.Columns.Add("CreditDebitTypes")
        dtmz.Columns.Add("kmqmyb")
        dtmz.Columns.Add("kmqmbwb")
        ' Side a sums opening amounts from FinMonthlyCloseDetail per four-character item prefix
        ' and currency. a11 and a33 take rows with CloseFinItemDRType 0, while a22 and a44 take
        ' all other rows, from CloseInitOrgAmt and CloseInitAmt respectively. A prefix survives
        ' the join only if it exists as a FinItemNo in MTFinItem, so detail item "100201" rolls
        ' into "1002" only when "1002" is an item. qqsql is spliced in verbatim as a continuation
        ' of this WHERE clause, so it must be empty or a valid condition fragment.
        Dim sql = "select * from ( select left(" & "CloseFinItem" & ",4) a1,MTFinItem.FinItemCDType CloseFinItemDRTypes,CloseCurrency,sum(case when CloseFinItemDRType=0 then  CloseInitOrgAmt else 0 end) a11,sum(case when CloseFinItemDRType=0 then   0  else CloseInitOrgAmt end) a22,sum(case when CloseFinItemDRType=0 then  CloseInitAmt else 0 end) a33,sum(case when CloseFinItemDRType=0 then   0  else CloseInitAmt end) a44,sum(CloseInitOrgAmt)a2,sum(CloseInitAmt)a3,sum(CloseFinOrgAmt)a4,sum(CloseFinAmt)a5 from FinMonthlyCloseDetail ,MTFinItem  where left(CloseFinItem,4) = FinItemNo " & qqsql
        ' Side b sums voucher fees per four-character prefix, currency, direction code and item
        ' name. borrow and loan are the VouDebitFee and VouCreditFee totals, while lastborrow and
        ' lastloan split FeeAmount by CreditDebitType 0 or 1.
        sql = sql & " group by left(" & "CloseFinItem" & ",4),FinItemCDType,CloseCurrency)a right join (select left(FinFeeTypeNo,4)b1 , MTFinItem.FinItemNameC namec,MTFinItem.FinItemCDType  CreditDebitTypes,CurrencyType,SUM(VouDebitFee) borrow,SUM((case when CreditDebitType=0 then FeeAmount else 0 end)) lastborrow,"
        ' Only vouchers with VOverFlag equal to 1 are counted. qmsql is appended verbatim after
        ' this condition, so it must fit there or be empty.
        sql = sql & "SUM(VouCreditFee) loan ,SUM((case when CreditDebitType=1 then FeeAmount else 0 end)) lastloan from FinVoucherFee  ,MTFinItem,finvoucher  where left(FinFeeTypeNo,4) = FinItemNo  and finvoucher.voucherID=finvoucherfee.voucherID and finvoucher.VOverFlag =1 " & qmsql
        sql = sql & " group by left(FinFeeTypeNo,4),CurrencyType,FinItemCDType,MTFinItem.FinItemNameC)b on a.a1=b.b1 and a.CloseCurrency=b.CurrencyType "
        ' a.a1 not null after the right join keeps only prefix and currency pairs present on both
        ' sides. A Nothing result from the service skips the whole block and leaves dtmz as it
        ' was.
        Dim dtwbkm As DataTable = Me.G_objService.DB_ExecSelectSQLTable(sql & "  where a.a1 is not null", False)
        If dtwbkm IsNot Nothing Then
            If dtwbkm.Rows.Count > 0 Then
                For i As Integer = 0 To CInt(dtwbkm.Rows.Count - 1)
                    Dim dr As System.Data.DataRow = dtmz.NewRow()
                    dr("FinFeeTypeNo") = dtwbkm.Rows(i)("b1").ToString()
                    dr("FeTypeNoName") = dtwbkm.Rows(i)("namec").ToString()
                    ' CreditDebitType holds the opening direction and CreditDebitTypes the closing
                    ' direction. Both start from the item's FinItemCDType through Getcdt, and each
                    ' may be flipped on its own below. CInt on the text of a null value would
                    ' throw, so these columns must be filled.
                    dr("CreditDebitType") = Getcdt(CInt(dtwbkm.Rows(i)("CreditDebitTypes").ToString()))
                    dr("CreditDebitTypes") = Getcdt(CInt(dtwbkm.Rows(i)("CreditDebitTypes").ToString()))
                    dr("CurrencyType") = GetCurr(CInt(dtwbkm.Rows(i)("CurrencyType").ToString()))
                    ' The opening balance is taken on the item's own side: debit minus credit for
                    ' items Getcdt reports as 借, credit minus debit otherwise. CDbl is applied
                    ' directly to side-a sums, so an empty (null) sum would throw here, unlike the
                    ' Val calls used for voucher sums.
                    If dr("CreditDebitType") = "借" Then
                        dr("kmqqyb") = CDbl(dtwbkm.Rows(i)("a11").ToString()) - CDbl(dtwbkm.Rows(i)("a22").ToString())
                        dr("kmqqbwb") = CDbl(dtwbkm.Rows(i)("a33").ToString()) - CDbl(dtwbkm.Rows(i)("a44").ToString())
                    Else
                        dr("kmqqyb") = CDbl(dtwbkm.Rows(i)("a22").ToString()) - CDbl(dtwbkm.Rows(i)("a11").ToString())
                        dr("kmqqbwb") = CDbl(dtwbkm.Rows(i)("a44").ToString()) - CDbl(dtwbkm.Rows(i)("a33").ToString())
                    End If
                    ' A negative result means the balance sits on the other side, so both amounts
                    ' are negated and the opening direction is swapped. Only kmqqbwb is tested, so
                    ' kmqqyb is negated along with it whatever its own sign.
                    If dr("kmqqbwb") < 0 Then
                        dr("kmqqyb") = 0 - dr("kmqqyb")
                        dr("kmqqbwb") = 0 - dr("kmqqbwb")

                        If dr("CreditDebitType") = "借" Then
                            dr("CreditDebitType") = "贷"
                        Else
                            dr("CreditDebitType") = "借"
                        End If
                    End If



                    ' Period sums are copied as the text of the database values; a null sum
                    ' becomes an empty string.
                    dr("bqjfyb") = dtwbkm.Rows(i)("lastborrow").ToString()
                    dr("bqjfbwb") = dtwbkm.Rows(i)("borrow").ToString()
                    dr("bqdfyb") = dtwbkm.Rows(i)("lastloan").ToString()
                    dr("bqdfbwb") = dtwbkm.Rows(i)("loan").ToString()

                    ' The closing branch asks Getcdt again instead of reading CreditDebitType, so
                    ' the opening flip above has no effect on it. It restarts from the unsigned
                    ' opening difference.
                    If Getcdt(CInt(dtwbkm.Rows(i)("CreditDebitTypes").ToString())) = "借" Then

                        ' Closing is the opening difference plus period debits minus period
                        ' credits. Example: a11 100, a22 30, lastborrow 20 and lastloan 150 give
                        ' 70 + 20 - 150 = -60. With a33 700, a44 210, borrow 140 and loan 1050,
                        ' kmqmbwb is 490 + 140 - 1050 = -420. Val turns an empty voucher sum into
                        ' 0.
                        dr("kmqmyb") = Val(CDbl(dtwbkm.Rows(i)("a11").ToString()) - CDbl(dtwbkm.Rows(i)("a22").ToString())) + Val(dtwbkm.Rows(i)("lastborrow").ToString()) - Val(dtwbkm.Rows(i)("lastloan").ToString())
                        dr("kmqmbwb") = Val(CDbl(dtwbkm.Rows(i)("a33").ToString()) - CDbl(dtwbkm.Rows(i)("a44").ToString())) + Val(dtwbkm.Rows(i)("borrow").ToString()) - Val(dtwbkm.Rows(i)("loan").ToString())

                        ' Continuing the example, -420 is negative, so the row stores 60 and 420
                        ' and marks the closing side 贷; a non-negative result keeps 借.
                        If dr("kmqmbwb") < 0 Then
                            dr("kmqmyb") = 0 - dr("kmqmyb")
                            dr("kmqmbwb") = 0 - dr("kmqmbwb")
                            dr("CreditDebitTypes") = "贷"
                        End If
                    Else
                        ' For the other direction the formula is mirrored: credit minus debit for
                        ' the opening part, plus period credits minus period debits.
                        dr("kmqmyb") = Val(CDbl(dtwbkm.Rows(i)("a22").ToString()) - CDbl(dtwbkm.Rows(i)("a11").ToString())) + Val(dtwbkm.Rows(i)("lastloan").ToString()) - Val(dtwbkm.Rows(i)("lastborrow").ToString())
                        dr("kmqmbwb") = Val(CDbl(dtwbkm.Rows(i)("a44").ToString()) - CDbl(dtwbkm.Rows(i)("a33").ToString())) + Val(dtwbkm.Rows(i)("loan").ToString()) - Val(dtwbkm.Rows(i)("borrow").ToString())

                        If dr("kmqmbwb") < 0 Then
                            dr("kmqmyb") = 0 - dr("kmqmyb")
                            dr("kmqmbwb") = 0 - dr("kmqmbwb")
                            dr("CreditDebitTypes") = "借"
                        End If
                    End If



                    dtmz.Rows.Add(dr)
                Next
            End If
        End If
        ' The same two-sided query text is rebuilt so a different WHERE tail can select the other
        ' part of the right join.
        sql = "select * from ( select left(" & "CloseFinItem" & ",4) a1,MTFinItem.FinItemCDType CloseFinItemDRTypes,CloseCurrency,sum(case when CloseFinItemDRType=0 then  CloseInitOrgAmt else 0 end) a11,sum(case when CloseFinItemDRType=0 then   0  else CloseInitOrgAmt end) a22,sum(case when CloseFinItemDRType=0 then  CloseInitAmt else 0 end) a33,sum(case when CloseFinItemDRType=0 then   0  else CloseInitAmt end) a44,sum(CloseInitOrgAmt)a2,sum(CloseInitAmt)a3,sum(CloseFinOrgAmt)a4,sum(CloseFinAmt)a5 from FinMonthlyCloseDetail ,MTFinItem  where left(CloseFinItem,4) = FinItemNo " & qqsql
        sql = sql & " group by left(" & "CloseFinItem" & ",4),FinItemCDType,CloseCurrency)a right join (select left(FinFeeTypeNo,4)b1 , MTFinItem.FinItemNameC namec,MTFinItem.FinItemCDType  CreditDebitTypes,CurrencyType,SUM(VouDebitFee) borrow,SUM((case when CreditDebitType=0 then FeeAmount else 0 end)) lastborrow,"
        sql = sql & " SUM(VouCreditFee) loan ,SUM((case when CreditDebitType=1 then FeeAmount else 0 end)) lastloan from FinVoucherFee  ,MTFinItem,finvoucher  where left(FinFeeTypeNo,4) = FinItemNo  and finvoucher.voucherID=finvoucherfee.voucherID and finvoucher.VOverFlag =1 " & qmsql
        sql = sql & " group by left(FinFeeTypeNo,4),CurrencyType,FinItemCDType,MTFinItem.FinItemNameC)b on a.a1=b.b1 and a.CloseCurrency=b.CurrencyType "
        ' a.a1 null keeps prefix and currency pairs that have voucher activity but no close detail
        ' rows. Every side-a column is null here, and this block never reads one.
        dtwbkm = Me.G_objService.DB_ExecSelectSQLTable(sql & "  where a.a1 is null", False)
        If dtwbkm IsNot Nothing Then
            If dtwbkm.Rows.Count > 0 Then
                For i As Integer = 0 To CInt(dtwbkm.Rows.Count - 1)
                    Dim dr As System.Data.DataRow = dtmz.NewRow()
                    dr("FinFeeTypeNo") = dtwbkm.Rows(i)("b1").ToString()
                    dr("FeTypeNoName") = dtwbkm.Rows(i)("namec").ToString()
                    dr("CreditDebitType") = Getcdt(CInt(dtwbkm.Rows(i)("CreditDebitTypes").ToString()))
                    dr("CreditDebitTypes") = Getcdt(CInt(dtwbkm.Rows(i)("CreditDebitTypes").ToString()))
                    dr("CurrencyType") = GetCurr(CInt(dtwbkm.Rows(i)("CurrencyType").ToString()))
                    ' With no close detail the opening balance is zero, so no opening flip applies
                    ' and CreditDebitType keeps the item's own direction.
                    dr("kmqqyb") = 0
                    dr("kmqqbwb") = 0

                    dr("bqjfyb") = dtwbkm.Rows(i)("lastborrow").ToString()
                    dr("bqjfbwb") = dtwbkm.Rows(i)("borrow").ToString()
                    dr("bqdfyb") = dtwbkm.Rows(i)("lastloan").ToString()
                    dr("bqdfbwb") = dtwbkm.Rows(i)("loan").ToString()


                    ' The closing balance is just the period movement on the item's side. Example:
                    ' a debit-side item with borrow 300 and loan 500 gets kmqmbwb -200, which is
                    ' stored as 200 with closing direction 贷.
                    If Getcdt(CInt(dtwbkm.Rows(i)("CreditDebitTypes").ToString())) = "借" Then
                        dr("kmqmyb") = Val(dtwbkm.Rows(i)("lastborrow").ToString()) - Val(dtwbkm.Rows(i)("lastloan").ToString())
                        dr("kmqmbwb") = Val(dtwbkm.Rows(i)("borrow").ToString()) - Val(dtwbkm.Rows(i)("loan").ToString())

                        If dr("kmqmbwb") < 0 Then
                            dr("kmqmyb") = 0 - dr("kmqmyb")
                            dr("kmqmbwb") = 0 - dr("kmqmbwb")
                            dr("CreditDebitTypes") = "贷"
                        End If
                    Else
                        dr("kmqmyb") = Val(dtwbkm.Rows(i)("lastloan").ToString()) - Val(dtwbkm.Rows(i)("lastborrow").ToString())
                        dr("kmqmbwb") = Val(dtwbkm.Rows(i)("loan").ToString()) - Val(dtwbkm.Rows(i)("borrow").ToString())

                        If dr("kmqmbwb") < 0 Then
                            dr("kmqmyb") = 0 - dr("kmqmyb")
                            dr("kmqmbwb") = 0 - dr("kmqmbwb")
                            dr("CreditDebitTypes") = "借"
                        End If
                    End If

                    dtmz.Rows.Add(dr)
                Next
            End If
        End If
        ' This variant moves the item name into side a, because rows without voucher activity can
        ' take their name only from the close side.
        sql = "select * from ( select left(" & "CloseFinItem" & ",4) a1, MTFinItem.FinItemNameC namec,MTFinItem.FinItemCDType CloseFinItemDRTypes,CloseCurrency,sum(case when CloseFinItemDRType=0 then  CloseInitOrgAmt else 0 end) a11,sum(case when CloseFinItemDRType=0 then   0  else CloseInitOrgAmt end) a22,sum(case when CloseFinItemDRType=0 then  CloseInitAmt else 0 end) a33,sum(case when CloseFinItemDRType=0 then   0  else CloseInitAmt end) a44,sum(CloseInitOrgAmt)a2,sum(CloseInitAmt)a3,sum(CloseFinOrgAmt)a4,sum(CloseFinAmt)a5 from FinMonthlyCloseDetail,MTFinItem  where left(CloseFinItem,4) = FinItemNo " & qqsql
        sql = sql & " group by left(" & "CloseFinItem" & ",4),FinItemCDType,CloseCurrency,MTFinItem.FinItemNameC)a left join (select left(FinFeeTypeNo,4)b1,MTFinItem.FinItemCDType  CreditDebitTypes,CurrencyType,SUM(VouDebitFee) borrow,SUM((case when CreditDebitType=0 then FeeAmount else 0 end)) lastborrow,SUM(VouCreditFee) loan ,"
        sql = sql & " SUM((case when CreditDebitType=1 then FeeAmount else 0 end)) lastloan from FinVoucherFee   ,MTFinItem,finvoucher  where left(FinFeeTypeNo,4) = FinItemNo  and finvoucher.voucherID=finvoucherfee.voucherID and finvoucher.VOverFlag =1 " & qmsql
        sql = sql & " group by left(FinFeeTypeNo,4),CurrencyType,FinItemCDType)b on a.a1=b.b1 and a.CloseCurrency=b.CurrencyType "
        ' A left join with b.b1 null keeps close-detail prefixes and currencies that had no
        ' counted vouchers. Key, name, direction and currency are therefore read from side-a
        ' columns.
        dtwbkm = Me.G_objService.DB_ExecSelectSQLTable(sql & "  where b.b1 is null", False)
        If dtwbkm IsNot Nothing Then
            If dtwbkm.Rows.Count > 0 Then
                For i As Integer = 0 To CInt(dtwbkm.Rows.Count - 1)
                    Dim dr As System.Data.DataRow = dtmz.NewRow()
                    dr("FinFeeTypeNo") = dtwbkm.Rows(i)("a1").ToString()
                    dr("FeTypeNoName") = dtwbkm.Rows(i)("namec").ToString()
                    dr("CreditDebitType") = Getcdt(CInt(dtwbkm.Rows(i)("CloseFinItemDRTypes").ToString()))
                    dr("CreditDebitTypes") = Getcdt(CInt(dtwbkm.Rows(i)("CloseFinItemDRTypes").ToString()))
                    dr("CurrencyType") = GetCurr(CInt(dtwbkm.Rows(i)("CloseCurrency").ToString()))


                    ' Without movements the closing balance equals the opening balance, so both
                    ' pairs use the same side-dependent difference.
                    If dr("CreditDebitType") = "借" Then
                        dr("kmqqyb") = CDbl(dtwbkm.Rows(i)("a11").ToString()) - CDbl(dtwbkm.Rows(i)("a22").ToString())
                        dr("kmqqbwb") = CDbl(dtwbkm.Rows(i)("a33").ToString()) - CDbl(dtwbkm.Rows(i)("a44").ToString())

                        dr("kmqmyb") = CDbl(dtwbkm.Rows(i)("a11").ToString()) - CDbl(dtwbkm.Rows(i)("a22").ToString())
                        dr("kmqmbwb") = CDbl(dtwbkm.Rows(i)("a33").ToString()) - CDbl(dtwbkm.Rows(i)("a44").ToString())
                    Else
                        dr("kmqqyb") = CDbl(dtwbkm.Rows(i)("a22").ToString()) - CDbl(dtwbkm.Rows(i)("a11").ToString())
                        dr("kmqqbwb") = CDbl(dtwbkm.Rows(i)("a44").ToString()) - CDbl(dtwbkm.Rows(i)("a33").ToString())

                        dr("kmqmyb") = CDbl(dtwbkm.Rows(i)("a22").ToString()) - CDbl(dtwbkm.Rows(i)("a11").ToString())
                        dr("kmqmbwb") = CDbl(dtwbkm.Rows(i)("a44").ToString()) - CDbl(dtwbkm.Rows(i)("a33").ToString())

                    End If

                    ' Rows with no voucher activity get zero for all four period columns.
                    dr("bqjfyb") = 0
                    dr("bqjfbwb") = 0
                    dr("bqdfyb") = 0
                    dr("bqdfbwb") = 0

                    ' Because opening and closing are equal, one test on kmqmbwb sets the sign of
                    ' all four amounts, and both direction columns are swapped together.
                    If dr("kmqmbwb") < 0 Then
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
                    dtmz.Rows.Add(dr)
                Next
            End If
        End If


        '损益的
        Dim str As String
        ' At the type level, close detail and voucher fees are grouped by MTFinItem.FinItemType
        ' and currency, joining on the full item number rather than a four-character prefix.
        ' typeNo maps type 0 to 1999999, 1 to 2999999, 2 to 3999999, 3 to 4999999 and any other
        ' value to 5999999. These codes become FinFeeTypeNo and drive the direction rules below.
        ' typeNo is read from side b, which the right join always fills.
        str = "select (case b.FinItemType when 0 then 1999999 when 1 then 2999999  when 2 then 3999999  when 3 then 4999999 else 5999999 end) typeNo,* from (select FinItemType,CloseCurrency,sum(case when CloseFinItemDRType=0 then  CloseInitOrgAmt else 0 end) a1,sum(case when CloseFinItemDRType=0 then   0  else CloseInitOrgAmt end) a2,sum(case when CloseFinItemDRType=0 then  CloseInitAmt else 0 end) a3,sum(case when CloseFinItemDRType=0 then   0  else CloseInitAmt end) a4 from FinMonthlyCloseDetail,MTFinItem where CloseFinItem =FinItemNo  "
        str = str & qqsql
        str = str & "group by FinItemType,CloseCurrency)a right join (select FinItemType,CurrencyType,SUM(VouDebitFee) borrow,SUM((case when CreditDebitType=0 then FeeAmount else 0 end)) lastborrow,SUM(VouCreditFee) loan ,"
        str = str & " SUM((case when CreditDebitType=1 then FeeAmount else 0 end)) lastloan from FinVoucherFee ,MTFinItem ,finvoucher where FinFeeTypeNo = FinItemNo  and finvoucher.voucherID=finvoucherfee.voucherID and finvoucher.VOverFlag =1 "
        str = str & qmsql
        str = str & " group by FinItemType,CurrencyType)b on a.FinItemType=b.FinItemType  and a.CloseCurrency=b.CurrencyType"
        ' This keeps types that have both close detail and vouchers. The text in str is reused
        ' below with another tail for the voucher-only case.
        dtwbkm = Me.G_objService.DB_ExecSelectSQLTable(str & "  where a.FinItemType is not null", False)
        If dtwbkm IsNot Nothing Then
            If dtwbkm.Rows.Count > 0 Then
                For i As Integer = 0 To CInt(dtwbkm.Rows.Count - 1)
                    Dim dr As System.Data.DataRow = dtmz.NewRow()
                    ' typeNo is numeric in this query, so its text is "1999999" and so on,
                    ' matching the string tests below. Type rows carry no name, and both direction
                    ' columns are filled later by the sign tests.
                    dr("FinFeeTypeNo") = dtwbkm.Rows(i)("typeNo").ToString()
                    dr("FeTypeNoName") = ""
                    dr("CreditDebitTypes") = ""
                    dr("CreditDebitType") = ""
                    dr("CurrencyType") = GetCurr(CInt(dtwbkm.Rows(i)("CurrencyType").ToString()))
                    dr("bqjfyb") = dtwbkm.Rows(i)("lastborrow").ToString()
                    dr("bqjfbwb") = dtwbkm.Rows(i)("borrow").ToString()
                    dr("bqdfyb") = dtwbkm.Rows(i)("lastloan").ToString()
                    dr("bqdfbwb") = dtwbkm.Rows(i)("loan").ToString()

                    ' Only 1999999 uses debit minus credit; every other type uses credit minus
                    ' debit for both opening and closing.
                    If dr("FinFeeTypeNo") = "1999999" Then
                        dr("kmqqyb") = CDbl(dtwbkm.Rows(i)("a1").ToString()) - CDbl(dtwbkm.Rows(i)("a2").ToString())
                        dr("kmqqbwb") = CDbl(dtwbkm.Rows(i)("a3").ToString()) - CDbl(dtwbkm.Rows(i)("a4").ToString())
                        dr("kmqmyb") = Val(CDbl(dtwbkm.Rows(i)("a1").ToString()) - CDbl(dtwbkm.Rows(i)("a2").ToString())) + Val(dtwbkm.Rows(i)("lastborrow").ToString()) - Val(dtwbkm.Rows(i)("lastloan").ToString())
                        dr("kmqmbwb") = Val(CDbl(dtwbkm.Rows(i)("a3").ToString()) - CDbl(dtwbkm.Rows(i)("a4").ToString())) + Val(dtwbkm.Rows(i)("borrow").ToString()) - Val(dtwbkm.Rows(i)("loan").ToString())
                    Else
                        dr("kmqqyb") = CDbl(dtwbkm.Rows(i)("a2").ToString()) - CDbl(dtwbkm.Rows(i)("a1").ToString())
                        dr("kmqqbwb") = CDbl(dtwbkm.Rows(i)("a4").ToString()) - CDbl(dtwbkm.Rows(i)("a3").ToString())
                        dr("kmqmyb") = Val(CDbl(dtwbkm.Rows(i)("a2").ToString()) - CDbl(dtwbkm.Rows(i)("a1").ToString())) + Val(dtwbkm.Rows(i)("lastloan").ToString()) - Val(dtwbkm.Rows(i)("lastborrow").ToString())
                        dr("kmqmbwb") = Val(CDbl(dtwbkm.Rows(i)("a4").ToString()) - CDbl(dtwbkm.Rows(i)("a3").ToString())) + Val(dtwbkm.Rows(i)("loan").ToString()) - Val(dtwbkm.Rows(i)("borrow").ToString())
                    End If

                    ' Here the opening sign is tested on kmqqyb, not on kmqqbwb as in the item
                    ' rows. The direction comes from a fixed map: when the value is negative,
                    ' 1999999 and 4999999 get 贷 while 2999999, 3999999 and 5999999 get 借;
                    ' otherwise 1999999 gets 借 and every other type gets 贷.
                    If dr("kmqqyb") < 0 Then
                        dr("kmqqyb") = 0 - dr("kmqqyb")
                        dr("kmqqbwb") = 0 - dr("kmqqbwb")
                        If dr("FinFeeTypeNo") = "1999999" Then
                            dr("CreditDebitType") = "贷"
                        ElseIf dr("FinFeeTypeNo") = "2999999" Then
                            dr("CreditDebitType") = "借"
                        ElseIf dr("FinFeeTypeNo") = "3999999" Then
                            dr("CreditDebitType") = "借"
                        ElseIf dr("FinFeeTypeNo") = "4999999" Then
                            dr("CreditDebitType") = "贷"
                        ElseIf dr("FinFeeTypeNo") = "5999999" Then
                            dr("CreditDebitType") = "借"
                        End If
                    Else
                        If dr("FinFeeTypeNo") = "1999999" Then
                            dr("CreditDebitType") = "借"
                        ElseIf dr("FinFeeTypeNo") = "2999999" Then
                            dr("CreditDebitType") = "贷"
                        ElseIf dr("FinFeeTypeNo") = "3999999" Then
                            dr("CreditDebitType") = "贷"
                        ElseIf dr("FinFeeTypeNo") = "4999999" Then
                            dr("CreditDebitType") = "贷"
                        ElseIf dr("FinFeeTypeNo") = "5999999" Then
                            dr("CreditDebitType") = "贷"
                        End If
                    End If
                    ' The closing direction uses the same map with the sign of kmqmbwb. Example:
                    ' type 2999999 with a2 - a1 = 50, lastloan 10 and lastborrow 90 gives kmqmyb
                    ' -30. If kmqmbwb is also negative, both are made positive and
                    ' CreditDebitTypes becomes 借.
                    If dr("kmqmbwb") < 0 Then
                        dr("kmqmyb") = 0 - dr("kmqmyb")
                        dr("kmqmbwb") = 0 - dr("kmqmbwb")
                        If dr("FinFeeTypeNo") = "1999999" Then
                            dr("CreditDebitTypes") = "贷"
                        ElseIf dr("FinFeeTypeNo") = "2999999" Then
                            dr("CreditDebitTypes") = "借"
                        ElseIf dr("FinFeeTypeNo") = "3999999" Then
                            dr("CreditDebitTypes") = "借"
                        ElseIf dr("FinFeeTypeNo") = "4999999" Then
                            dr("CreditDebitTypes") = "贷"
                        ElseIf dr("FinFeeTypeNo") = "5999999" Then
                            dr("CreditDebitTypes") = "借"
                        End If
                    Else
                        If dr("FinFeeTypeNo") = "1999999" Then
                            dr("CreditDebitTypes") = "借"
                        ElseIf dr("FinFeeTypeNo") = "2999999" Then
                            dr("CreditDebitTypes") = "贷"
                        ElseIf dr("FinFeeTypeNo") = "3999999" Then
                            dr("CreditDebitTypes") = "贷"
                        ElseIf dr("FinFeeTypeNo") = "4999999" Then
                            dr("CreditDebitTypes") = "贷"
                        ElseIf dr("FinFeeTypeNo") = "5999999" Then
                            dr("CreditDebitTypes") = "贷"
                        End If
                    End If
                    dtmz.Rows.Add(dr)
                Next
            End If

        End If

        ' This keeps types with voucher activity only; typeNo and CurrencyType both come from side
        ' b, which the right join fills.
        dtwbkm = Me.G_objService.DB_ExecSelectSQLTable(str & "  where a.FinItemType is  null", False)
        If dtwbkm IsNot Nothing Then
            If dtwbkm.Rows.Count > 0 Then
                For i As Integer = 0 To CInt(dtwbkm.Rows.Count - 1)
                    Dim dr As System.Data.DataRow = dtmz.NewRow()
                    dr("FinFeeTypeNo") = dtwbkm.Rows(i)("typeNo").ToString()
                    dr("FeTypeNoName") = ""
                    dr("CreditDebitType") = ""
                    dr("CreditDebitTypes") = ""
                    dr("CurrencyType") = GetCurr(CInt(dtwbkm.Rows(i)("CurrencyType").ToString()))

                    ' The opening is zero, so the later kmqqyb test always takes the non-negative
                    ' branch and CreditDebitType gets each type's normal side.
                    dr("kmqqyb") = 0
                    dr("kmqqbwb") = 0


                    dr("bqjfyb") = dtwbkm.Rows(i)("lastborrow").ToString()
                    dr("bqjfbwb") = dtwbkm.Rows(i)("borrow").ToString()
                    dr("bqdfyb") = dtwbkm.Rows(i)("lastloan").ToString()
                    dr("bqdfbwb") = dtwbkm.Rows(i)("loan").ToString()

                    ' The closing is the period movement alone: debit minus credit for 1999999,
                    ' credit minus debit for the other types.
                    If dr("FinFeeTypeNo") = "1999999" Then
                        dr("kmqmyb") = Val(dtwbkm.Rows(i)("lastborrow").ToString()) - Val(dtwbkm.Rows(i)("lastloan").ToString())
                        dr("kmqmbwb") = Val(dtwbkm.Rows(i)("borrow").ToString()) - Val(dtwbkm.Rows(i)("loan").ToString())
                    Else
                        dr("kmqmyb") = Val(dtwbkm.Rows(i)("lastloan").ToString()) - Val(dtwbkm.Rows(i)("lastborrow").ToString())
                        dr("kmqmbwb") = Val(dtwbkm.Rows(i)("loan").ToString()) - Val(dtwbkm.Rows(i)("borrow").ToString())
                    End If

                    If dr("kmqqyb") < 0 Then
                        dr("kmqqyb") = 0 - dr("kmqqyb")
                        dr("kmqqbwb") = 0 - dr("kmqqbwb")

                        If dr("FinFeeTypeNo") = "1999999" Then
                            dr("CreditDebitType") = "贷"
                        ElseIf dr("FinFeeTypeNo") = "2999999" Then
                            dr("CreditDebitType") = "借"
                        ElseIf dr("FinFeeTypeNo") = "3999999" Then
                            dr("CreditDebitType") = "借"
                        ElseIf dr("FinFeeTypeNo") = "4999999" Then
                            dr("CreditDebitType") = "贷"
                        ElseIf dr("FinFeeTypeNo") = "5999999" Then
                            dr("CreditDebitType") = "借"
                        End If
                    Else
                        If dr("FinFeeTypeNo") = "1999999" Then
                            dr("CreditDebitType") = "借"
                        ElseIf dr("FinFeeTypeNo") = "2999999" Then
                            dr("CreditDebitType") = "贷"
                        ElseIf dr("FinFeeTypeNo") = "3999999" Then
                            dr("CreditDebitType") = "贷"
                        ElseIf dr("FinFeeTypeNo") = "4999999" Then
                            dr("CreditDebitType") = "贷"
                        ElseIf dr("FinFeeTypeNo") = "5999999" Then
                            dr("CreditDebitType") = "贷"
                        End If
                    End If
                    If dr("kmqmbwb") < 0 Then
                        dr("kmqmyb") = 0 - dr("kmqmyb")
                        dr("kmqmbwb") = 0 - dr("kmqmbwb")
                        If dr("FinFeeTypeNo") = "1999999" Then
                            dr("CreditDebitTypes") = "贷"
                        ElseIf dr("FinFeeTypeNo") = "2999999" Then
                            dr("CreditDebitTypes") = "借"
                        ElseIf dr("FinFeeTypeNo") = "3999999" Then
                            dr("CreditDebitTypes") = "借"
                        ElseIf dr("FinFeeTypeNo") = "4999999" Then
                            dr("CreditDebitTypes") = "贷"
                        ElseIf dr("FinFeeTypeNo") = "5999999" Then
                            dr("CreditDebitTypes") = "借"
                        End If
                    Else
                        If dr("FinFeeTypeNo") = "1999999" Then
                            dr("CreditDebitTypes") = "借"
                        ElseIf dr("FinFeeTypeNo") = "2999999" Then
                            dr("CreditDebitTypes") = "贷"
                        ElseIf dr("FinFeeTypeNo") = "3999999" Then
                            dr("CreditDebitTypes") = "贷"
                        ElseIf dr("FinFeeTypeNo") = "4999999" Then
                            dr("CreditDebitTypes") = "贷"
                        ElseIf dr("FinFeeTypeNo") = "5999999" Then
                            dr("CreditDebitTypes") = "贷"
                        End If
                    End If
                    dtmz.Rows.Add(dr)
                Next
            End If
        End If

        '余额的
        str = "select (case a.FinItemType when 0 then '1999999' when 1 then '2999999'  when 2 then '3999999'  when 3 then '4999999' else '5999999' end) typeNo,* from (select FinItemType,CloseCurrency,sum(case when CloseFinItemDRType=0 then  CloseInitOrgAmt else 0 end) a1,sum(case when CloseFinItemDRType=0 then   0  else CloseInitOrgAmt end) a2,sum(case when CloseFinItemDRType=0 then  CloseInitAmt else 0 end) a3,sum(case when CloseFinItemDRType=0 then   0  else CloseInitAmt end) a4  from FinMonthlyCloseDetail,MTFinItem where CloseFinItem =FinItemNo  "
        str = str & qqsql
        str = str & "group by FinItemType,CloseCurrency)a left join (select FinItemType,CurrencyType,SUM(VouDebitFee) borrow,SUM((case when CreditDebitType=0 then FeeAmount else 0 end)) lastborrow,SUM(VouCreditFee) loan ,"
        str = str & " SUM((case when CreditDebitType=1 then FeeAmount else 0 end)) lastloan from FinVoucherFee,MTFinItem  ,finvoucher where FinFeeTypeNo = FinItemNo  and finvoucher.voucherID=finvoucherfee.voucherID and finvoucher.VOverFlag =1 "
        str = str & qmsql
        str = str & " group by FinItemType,CurrencyType)b on a.FinItemType=b.FinItemType  and a.CloseCurrency=b.CurrencyType"
        ' b.FinItemType null after the left join keeps types with close detail but no counted
        ' vouchers. In this query typeNo is built from side a as a quoted string, since side b is
        ' null for every kept row.
        dtwbkm = Me.G_objService.DB_ExecSelectSQLTable(str & "    where b.FinItemType is  null", False)
        If dtwbkm IsNot Nothing Then
            If dtwbkm.Rows.Count > 0 Then
                For i As Integer = 0 To CInt(dtwbkm.Rows.Count - 1)
                    Dim dr As System.Data.DataRow = dtmz.NewRow()
                    dr("FinFeeTypeNo") = dtwbkm.Rows(i)("typeNo").ToString()
                    dr("FeTypeNoName") = ""
                    dr("CreditDebitTypes") = ""
                    ' Currency comes from CloseCurrency because CurrencyType belongs to side b and
                    ' is null here. CreditDebitType is left unset for now; the final sign test
                    ' fills it for each row, since the CASE maps every type to one of the five
                    ' codes.
                    dr("CurrencyType") = GetCurr(CInt(dtwbkm.Rows(i)("CloseCurrency").ToString()))

                    dr("bqjfyb") = 0
                    dr("bqjfbwb") = 0
                    dr("bqdfyb") = 0
                    dr("bqdfbwb") = 0
                    dr("kmqmyb") = Val(CDbl(dtwbkm.Rows(i)("a1").ToString()) - CDbl(dtwbkm.Rows(i)("a2").ToString()))
                    dr("kmqmbwb") = Val(CDbl(dtwbkm.Rows(i)("a3").ToString()) - CDbl(dtwbkm.Rows(i)("a4").ToString()))

                    ' With no movements the closing pair equals the opening pair, computed as
                    ' debit minus credit for 1999999 and credit minus debit otherwise.
                    If dr("FinFeeTypeNo") = "1999999" Then
                        dr("kmqqyb") = CDbl(dtwbkm.Rows(i)("a1").ToString()) - CDbl(dtwbkm.Rows(i)("a2").ToString())
                        dr("kmqqbwb") = Val(CDbl(dtwbkm.Rows(i)("a3").ToString()) - CDbl(dtwbkm.Rows(i)("a4").ToString()))

                        dr("kmqmyb") = Val(CDbl(dtwbkm.Rows(i)("a1").ToString()) - CDbl(dtwbkm.Rows(i)("a2").ToString()))
                        dr("kmqmbwb") = Val(CDbl(dtwbkm.Rows(i)("a3").ToString()) - CDbl(dtwbkm.Rows(i)("a4").ToString()))

                    Else
                        dr("kmqqyb") = CDbl(dtwbkm.Rows(i)("a2").ToString()) - CDbl(dtwbkm.Rows(i)("a1").ToString())
                        dr("kmqqbwb") = Val(CDbl(dtwbkm.Rows(i)("a4").ToString()) - CDbl(dtwbkm.Rows(i)("a3").ToString()))

                        dr("kmqmyb") = Val(CDbl(dtwbkm.Rows(i)("a2").ToString()) - CDbl(dtwbkm.Rows(i)("a1").ToString()))
                        dr("kmqmbwb") = Val(CDbl(dtwbkm.Rows(i)("a4").ToString()) - CDbl(dtwbkm.Rows(i)("a3").ToString()))
                    End If


                    ' One test on kmqmbwb flips all four amounts and sets both direction columns
                    ' together from the same type map used above.
                    If dr("kmqmbwb") < 0 Then
                        dr("kmqqyb") = 0 - dr("kmqqyb")
                        dr("kmqqbwb") = 0 - dr("kmqqbwb")

                        dr("kmqmyb") = 0 - dr("kmqmyb")
                        dr("kmqmbwb") = 0 - dr("kmqmbwb")
                        If dr("FinFeeTypeNo") = "1999999" Then
                            dr("CreditDebitTypes") = "贷"
                            dr("CreditDebitType") = "贷"
                        ElseIf dr("FinFeeTypeNo") = "2999999" Then
                            dr("CreditDebitTypes") = "借"
                            dr("CreditDebitType") = "借"
                        ElseIf dr("FinFeeTypeNo") = "3999999" Then
                            dr("CreditDebitTypes") = "借"
                            dr("CreditDebitType") = "借"
                        ElseIf dr("FinFeeTypeNo") = "4999999" Then
                            dr("CreditDebitTypes") = "贷"
                            dr("CreditDebitType") = "贷"
                        ElseIf dr("FinFeeTypeNo") = "5999999" Then
                            dr("CreditDebitTypes") = "借"
                            dr("CreditDebitType") = "借"
                        End If
                    Else
                        If dr("FinFeeTypeNo") = "1999999" Then
                            dr("CreditDebitTypes") = "借"
                            dr("CreditDebitType") = "借"
                        ElseIf dr("FinFeeTypeNo") = "2999999" Then
                            dr("CreditDebitTypes") = "贷"
                            dr("CreditDebitType") = "贷"
                        ElseIf dr("FinFeeTypeNo") = "3999999" Then
                            dr("CreditDebitTypes") = "贷"
                            dr("CreditDebitType") = "贷"
                        ElseIf dr("FinFeeTypeNo") = "4999999" Then
                            dr("CreditDebitTypes") = "贷"
                            dr("CreditDebitType") = "贷"
                        ElseIf dr("FinFeeTypeNo") = "5999999" Then
                            dr("CreditDebitTypes") = "贷"
                            dr("CreditDebitType") = "贷"
                        End If
                    End If
                    dtmz.Rows.Add(dr)
                Next
            End If
        End If


        ' Item and type rows are ordered by the trimmed FinFeeTypeNo. When that key compares as
        ' text, a type code such as 1999999 sorts after every four-character code starting with 1
        ' and before codes starting with 2.
        Dim dtCopy = From x In dtmz Order By G_objService.SB_MyTrim(x.Field(Of String)("FinFeeTypeNo"))
        ' Clone copies only the schema, so dtnewss starts empty with the same String columns and
        ' gets the rows in sorted order through ImportRow.
        Dim dtnewss As DataTable = dtmz.Clone
        dtCopy.ToList.ForEach(Sub(x)
                                  dtnewss.ImportRow(x)
                              End Sub)
        ' Currency totals are added only when at least one item or type row exists; otherwise the
        ' empty clone is returned.
        If dtnewss.Rows.Count > 0 Then
            ' Currency totals aggregate close detail and voucher fees without MTFinItem, so they
            ' cover every row that qqsql and qmsql let through, whether or not its item code
            ' matched above. With no MTFinItem in scope here, the fragments may only name columns
            ' of the close-detail table and the voucher tables respectively.
            str = "select  * from  ( select CloseCurrency,sum(case when CloseFinItemDRType=0 then  CloseInitOrgAmt else 0 end) a1,sum(case when CloseFinItemDRType=0 then   "
            str = str & "0  else CloseInitOrgAmt end) a2,sum(case when CloseFinItemDRType=0 then  CloseInitAmt else 0 end) a3,sum(case when CloseFinItemDRType=0 then   0  else "
            str = str & "CloseInitAmt end) a4  from FinMonthlyCloseDetail where 1=1 "
            str = str & qqsql
            str = str & " group by CloseCurrency)a right join (select CurrencyType,SUM(VouDebitFee) borrow,SUM((case when CreditDebitType=0 then FeeAmount else 0 end)) lastborrow,"
            str = str & "SUM(VouCreditFee) loan ,SUM((case when CreditDebitType=1 then FeeAmount else 0 end)) lastloan from FinVoucherFee ,finvoucher where  finvoucher.voucherID=finvoucherfee.voucherID and finvoucher.VOverFlag =1 "
            str = str & qmsql
            str = str & " group by CurrencyType)b on a.CloseCurrency=b.CurrencyType "
            ' This keeps currencies present on both sides; CurrencyType from side b labels the
            ' total row.
            dtwbkm = Me.G_objService.DB_ExecSelectSQLTable(str & "  where   a.CloseCurrency is not null", False)
            If dtwbkm IsNot Nothing Then
                If dtwbkm.Rows.Count > 0 Then
                    For s As Integer = 0 To CInt(dtwbkm.Rows.Count - 1)
                        Dim dr As System.Data.DataRow = dtnewss.NewRow()
                        ' Total rows are keyed by the GetCurr text followed by 合计. They are added
                        ' after the sorted rows, not sorted with them.
                        dr("FinFeeTypeNo") = GetCurr(CInt(dtwbkm.Rows(s)("CurrencyType").ToString())) & "合计"
                        dr("FeTypeNoName") = ""
                        dr("CreditDebitType") = ""
                        dr("CreditDebitTypes") = ""
                        dr("CurrencyType") = GetCurr(CInt(dtwbkm.Rows(s)("CurrencyType").ToString()))
                        ' Totals are always debit minus credit, formatted with two decimals.
                        ' Example: a1 1000.5 and a2 400 give "600.50".
                        dr("kmqqyb") = Format(Val(CDbl(dtwbkm.Rows(s)("a1").ToString()) - CDbl(dtwbkm.Rows(s)("a2").ToString())), "0.00")
                        dr("kmqqbwb") = Format(Val(CDbl(dtwbkm.Rows(s)("a3").ToString()) - CDbl(dtwbkm.Rows(s)("a4").ToString())), "0.00")
                        ' Total rows carry no direction, so a negative opening is simply made
                        ' positive. The opening test uses kmqqyb, and the closing test below uses
                        ' kmqmbwb.
                        If dr("kmqqyb") < 0 Then
                            dr("kmqqyb") = 0 - dr("kmqqyb")
                            dr("kmqqbwb") = 0 - dr("kmqqbwb")
                        End If
                        dr("bqjfyb") = Format(Val(dtwbkm.Rows(s)("lastborrow").ToString()), "0.00")
                        dr("bqjfbwb") = Format(Val(dtwbkm.Rows(s)("borrow").ToString()), "0.00")
                        dr("bqdfyb") = Format(Val(dtwbkm.Rows(s)("lastloan").ToString()), "0.00")
                        dr("bqdfbwb") = Format(Val(dtwbkm.Rows(s)("loan").ToString()), "0.00")
                        ' The closing total is the currency's opening difference plus all period
                        ' debits minus all period credits.
                        dr("kmqmyb") = Format(Val(CDbl(dtwbkm.Rows(s)("a1").ToString()) - CDbl(dtwbkm.Rows(s)("a2").ToString())) + Val(dtwbkm.Rows(s)("lastborrow").ToString()) - Val(dtwbkm.Rows(s)("lastloan").ToString()), "0.00")
                        dr("kmqmbwb") = Format(Val(CDbl(dtwbkm.Rows(s)("a3").ToString()) - CDbl(dtwbkm.Rows(s)("a4").ToString())) + Val(dtwbkm.Rows(s)("borrow").ToString()) - Val(dtwbkm.Rows(s)("loan").ToString()), "0.00")
                        If dr("kmqmbwb") < 0 Then
                            dr("kmqmyb") = 0 - dr("kmqmyb")
                            dr("kmqmbwb") = 0 - dr("kmqmbwb")
                        End If
                        dtnewss.Rows.Add(dr)
                    Next
                End If
            End If


            ' These are currencies with vouchers but no close detail: the opening is zero and the
            ' closing is only the period movement.
            dtwbkm = Me.G_objService.DB_ExecSelectSQLTable(str & "  where a.CloseCurrency is  null", False)
            If dtwbkm IsNot Nothing Then
                If dtwbkm.Rows.Count > 0 Then
                    For s As Integer = 0 To CInt(dtwbkm.Rows.Count - 1)
                        Dim dr As System.Data.DataRow = dtnewss.NewRow()
                        dr("FinFeeTypeNo") = GetCurr(CInt(dtwbkm.Rows(s)("CurrencyType").ToString())) & "合计"
                        dr("FeTypeNoName") = ""
                        dr("CreditDebitTypes") = ""
                        dr("CreditDebitType") = ""
                        dr("CurrencyType") = GetCurr(CInt(dtwbkm.Rows(s)("CurrencyType").ToString()))
                        dr("kmqqyb") = Format(0, "0.00")
                        dr("kmqqbwb") = Format(0, "0.00")
                        dr("bqjfyb") = Format(Val(dtwbkm.Rows(s)("lastborrow").ToString()), "0.00")
                        dr("bqjfbwb") = Format(Val(dtwbkm.Rows(s)("borrow").ToString()), "0.00")
                        dr("bqdfyb") = Format(Val(dtwbkm.Rows(s)("lastloan").ToString()), "0.00")
                        dr("bqdfbwb") = Format(Val(dtwbkm.Rows(s)("loan").ToString()), "0.00")
                        ' The closing is debit minus credit of the period alone, made positive
                        ' below if kmqmbwb is negative.
                        dr("kmqmyb") = Format(Val(dtwbkm.Rows(s)("lastborrow").ToString()) - Val(dtwbkm.Rows(s)("lastloan").ToString()), "0.00")
                        dr("kmqmbwb") = Format(Val(dtwbkm.Rows(s)("borrow").ToString()) - Val(dtwbkm.Rows(s)("loan").ToString()), "0.00")
                        If dr("kmqmbwb") < 0 Then
                            dr("kmqmyb") = 0 - dr("kmqmyb")
                            dr("kmqmbwb") = 0 - dr("kmqmbwb")
                        End If
                        dtnewss.Rows.Add(dr)
                    Next
                End If
            End If

            ' A mirror query with a left join finds currencies that appear only in the close
            ' detail.
            str = "select  * from  ( select CloseCurrency,sum(case when CloseFinItemDRType=0 then  CloseInitOrgAmt else 0 end) a1,sum(case when CloseFinItemDRType=0 then   0 "
            str = str & " else CloseInitOrgAmt end) a2,sum(case when CloseFinItemDRType=0 then  CloseInitAmt else 0 end) a3,sum(case when CloseFinItemDRType=0 then   0 "
            str = str & " else CloseInitAmt end) a4  from FinMonthlyCloseDetail where 1=1 "
            str = str & qqsql
            str = str & " group by CloseCurrency)a left join (select CurrencyType,SUM(VouDebitFee) borrow,SUM((case when CreditDebitType=0 then FeeAmount else 0 end)) lastborrow,"
            str = str & " SUM(VouCreditFee) loan ,SUM((case when CreditDebitType=1 then FeeAmount else 0 end)) lastloan from FinVoucherFee,finvoucher "
            str = str & "where finvoucher.voucherID=finvoucherfee.voucherID and finvoucher.VOverFlag =1 "
            str = str & qmsql
            str = str & " group by CurrencyType)b on a.CloseCurrency=b.CurrencyType "
            ' b.CurrencyType null keeps close-only currencies, so labels and amounts come from
            ' side a and the period columns are zero.
            dtwbkm = Me.G_objService.DB_ExecSelectSQLTable(str & "    where  b.CurrencyType is  null", False)
            If dtwbkm IsNot Nothing Then
                If dtwbkm.Rows.Count > 0 Then
                    For s As Integer = 0 To CInt(dtwbkm.Rows.Count - 1)
                        Dim dr As System.Data.DataRow = dtnewss.NewRow()
                        dr("FinFeeTypeNo") = GetCurr(CInt(dtwbkm.Rows(s)("CloseCurrency").ToString())) & "合计"
                        dr("FeTypeNoName") = ""
                        dr("CreditDebitType") = ""
                        dr("CreditDebitTypes") = ""
                        dr("CurrencyType") = GetCurr(CInt(dtwbkm.Rows(s)("CloseCurrency").ToString()))
                        dr("kmqqyb") = Format(Val(CDbl(dtwbkm.Rows(s)("a1").ToString()) - CDbl(dtwbkm.Rows(s)("a2").ToString())), "0.00")
                        dr("kmqqbwb") = Format(Val(CDbl(dtwbkm.Rows(s)("a3").ToString()) - CDbl(dtwbkm.Rows(s)("a4").ToString())), "0.00")

                        dr("bqjfyb") = Format(0, "0.00")
                        dr("bqjfbwb") = Format(0, "0.00")
                        dr("bqdfyb") = Format(0, "0.00")
                        dr("bqdfbwb") = Format(0, "0.00")
                        dr("kmqmyb") = Format(Val(CDbl(dtwbkm.Rows(s)("a1").ToString()) - CDbl(dtwbkm.Rows(s)("a2").ToString())), "0.00")
                        dr("kmqmbwb") = Format(Val(CDbl(dtwbkm.Rows(s)("a3").ToString()) - CDbl(dtwbkm.Rows(s)("a4").ToString())), "0.00")
                        ' The closing equals the opening here, so one test on kmqmbwb flips all
                        ' four amounts.
                        If dr("kmqmbwb") < 0 Then
                            dr("kmqqyb") = 0 - dr("kmqqyb")
                            dr("kmqqbwb") = 0 - dr("kmqqbwb")
                            dr("kmqmyb") = 0 - dr("kmqmyb")
                            dr("kmqmbwb") = 0 - dr("kmqmbwb")
                        End If
                        dtnewss.Rows.Add(dr)
                    Next
                End If
            End If


        End If

        ' The result holds the sorted item and type rows, followed by currency totals in the order
        ' the three total queries return them.
        Return dtnewss
    End Function
End Class
