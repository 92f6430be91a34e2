''' <summary>Vouchers, settlement, period close and month close (FinVoucher, FinVoucherFee, SysAccOverLog, FinMonthlyCloseDetail).</summary>
Public Class VoucherTests

    ''' <summary>
    ''' Accounts on house bill 3 (HBL and MBL closed 2026-11-20 15:00): 1 receivable 100 RMB, 2
    ''' receivable 50 USD at 7, 3 payable 30 RMB. Settlement voucher 1 of partner C1 dated
    ''' 2026-11-30, rate 1; the system settings of the close; items 1122 and 6001 (6001 needs a department).
    ''' </summary>
    Private Shared Function Seed() As SysServer
        Dim svc = NewService()
        ' Account 2 is USD 50 at 7, which counts as 350. Account 3 is the only payable.
        Exec(svc, "insert into SvcAccount (AccountID, CreditDebitType, CurrencyType, TotalFeeAmount, ExchangeRate, HBillID, OrderBillID) values (1,1,0,100,1,3,8),(2,1,1,50,7,3,8),(3,0,0,30,1,3,8)")
        Exec(svc, "insert into SvcHBill (HBillID, OrderBillID, HBLCloseFlag, HBLCloseDate, MBLCloseFlag, MBLCloseDate) values (3,8,1,'2026-11-20 15:00:00',1,'2026-11-20 15:00:00')")
        Exec(svc, "insert into FinVoucher (VoucherID, VoucherCode, VoucherDate, VCdtDbtType, USDExchangRate, VoucherObjNo) values (1,'VOU2611300001','2026-11-30 00:00:00',1,1,'C1')")
        ' 10800 and 10801 start empty. The month close writes the close time into 10800 and the
        ' period into 10801.
        Exec(svc, "insert into SystemSet (SetIndex, SetValue) values (10800,''),(10801,'')")
        ' Only 6001 has the department flag, so only 6001 lines need a department when the voucher
        ' is finished or a line is checked.
        Exec(svc, "insert into MTFinItem (FinItemNo, FinItemDepartmentFlag) values ('1122',0),('6001',1)")
        Return svc
    End Function

    Private Shared Function Voucher(svc As SysServer) As FinVoucher
        Dim o As New FinVoucher
        o.SetService(svc)
        Return o
    End Function

    ''' <summary>Balanced lines on voucher 1: 1122 debit 100, 6001 credit 100, department 01.</summary>
    Private Shared Sub AddLines(svc As SysServer)
        Exec(svc, "insert into FinVoucherFee (VoucherID, FinFeeTypeNo, CreditDebitType, FeeAmount, VouDebitFee, VouCreditFee, VouDepartmentNo, VouObjectNo) values " &
                  "(1,'1122',0,100,100,0,'01','C1'),(1,'6001',1,100,0,100,'01','C1')")
    End Sub

    <Fact>
    Public Sub RowClasses_LoadSaveChangeDelete()
        Dim svc = Seed()
        Dim v = Voucher(svc)
        Assert.True(v.LoadFromDB(1))
        v.VoucherNote = "memo"
        Assert.True(v.SaveToDB())
        Assert.Equal("memo", Scalar(svc, "select VoucherNote from FinVoucher"))
        Dim fee As New FinVoucherFee
        fee.SetService(svc)
        fee.VoucherID = 1
        ' A fee row saved with only its VoucherID gets a key, and that key is then used to delete
        ' it.
        Assert.True(fee.SaveToDB())
        Assert.True(fee.Delete(fee.VoucherFeeID))
        Dim over As New SysAccOverLog
        over.SetService(svc)
        over.OverFee = 5
        Assert.True(over.SaveToDB())
        Assert.True(over.LoadFromDB(over.AccOverLogID))
        ' Delete with no argument works here because the row was loaded first.
        Assert.True(over.Delete())
        Dim close As New FinMonthlyCloseDetail
        close.SetService(svc)
        close.CloseFinItem = "1122"
        Assert.True(close.SaveToDB())
        Assert.True(close.Delete())
        ' The three counts add up to 0, so each row made above was deleted.
        Assert.Equal(0, Scalar(svc, "select count(*) from FinVoucherFee") + Scalar(svc, "select count(*) from SysAccOverLog") + Scalar(svc, "select count(*) from FinMonthlyCloseDetail"))
        ' A save the base refuses reaches the caller.
        v.ObjStatus = AWSysBase.SysConst.SysObjStatusConstants.EnmNormalEdited
        Assert.False(v.SaveToDB())
        Assert.Equal("当前对象状态错误!", v.ErrorMessage)
    End Sub

    <Fact>
    Public Sub FlowNoAndOpenAmount()
        Dim svc = Seed()
        Dim v = Voucher(svc)
        ' A code is VOU, then yyMMdd, then a 4-digit sequence. Voucher 1 already has sequence 0001
        ' on this day, so the next one is 0002.
        Assert.Equal("VOU2611300002", v.FlowNo(1, #11/30/2026#))
        ' With no date given, Now is used. No seeded code falls on that day, so the sequence
        ' starts at 0001.
        Assert.Equal("VOU" & Format(Now, "yyMMdd") & "0001", v.FlowNo(1))
        ' 100 + 50 at 7 - 30 of the other direction.
        Assert.Equal(420D, v.CheckAccTotalWithoutOver("1,2,3", 0, 1, 1))
        ' A list item that is not a number gives 0.
        Assert.Equal(0D, v.CheckAccTotalWithoutOver("1,x", 0, 1, 1))
    End Sub

    <Fact>
    Public Sub MakeAccountOver_SettlesAndRecalculates_DeleteOverItemUndoes()
        Dim svc = Seed()
        Dim v = Voucher(svc)
        ' 60 of account 1's 100 is settled. OverFlag becomes 2 (partly settled), and voucher 1's
        ' settled total becomes 60.
        Assert.True(v.MakeAccountOver(1, 1, 60, #11/30/2026#), v.ErrorMessage)
        Assert.Equal({CObj(60D), 2}, Row(svc, "select OverFeeAmount, OverFlag from SvcAccount where AccountID=1").ItemArray)
        Assert.Equal(60D, Scalar(svc, "select VOverFeeAmount from FinVoucher"))
        ' Only 40 is left open, so settling 50 is refused.
        Assert.False(v.MakeAccountOver(1, 1, 50, #11/30/2026#))
        Assert.Equal("剩余未销金额小于当前销账金额,不能够进行当前操作！", v.ErrorMessage)
        ' Settling the last 40 sets OverFlag to 1 (fully settled).
        Assert.True(v.MakeAccountOver(1, 1, 40, #11/30/2026#))
        Assert.Equal(1, Scalar(svc, "select OverFlag from SvcAccount where AccountID=1"))
        ' This undoes the 60 settlement, so the account drops back to 40 settled and OverFlag 2.
        Assert.True(v.DeleteOverItem(1))
        Assert.Equal({CObj(40D), 2}, Row(svc, "select OverFeeAmount, OverFlag from SvcAccount where AccountID=1").ItemArray)
        ' The stored totals are set to zero so the two recalculations must rebuild them from the
        ' remaining settlement, 40 on both.
        Exec(svc, "update SvcAccount set OverFeeAmount=0 where AccountID=1")
        Exec(svc, "update FinVoucher set VOverFeeAmount=0")
        Assert.True(v.RecalculateAccountOver(1))
        Assert.True(v.RecalculateFinVoucher(1))
        Assert.True(v.CheckOverItem(1))
        Assert.Equal({CObj(40D), 40D}, {Scalar(svc, "select OverFeeAmount from SvcAccount where AccountID=1"), Scalar(svc, "select VOverFeeAmount from FinVoucher")})
        ' Voucher 9 does not exist, so its data cannot be loaded.
        Assert.False(v.RecalculateFinVoucher(9))
        Assert.Equal("数据加载出错！", v.ErrorMessage)
    End Sub

    <Fact>
    Public Sub GuanZhang_ProfitRowsOfBillsClosedThatDay_ThenCancelAndReset()
        Dim svc = Seed()
        Dim v = Voucher(svc)
        ' The bills closed at 15:00; a close at 23:59:59 of that day takes them.
        Assert.True(v.GuanZhang(#11/20/2026 11:59:59 PM#))
        ' Income is 100 + 50 × 7 = 450, and cost is the payable 30.
        Assert.Equal({CObj(450D), 30D}, Row(svc, "select IncomeRMB, CostRMB from SvcOrderProfitMonth").ItemArray)
        Assert.Equal(3, Scalar(svc, "select count(*) from SvcAccount where FinCloseFlag=1"))

        Exec(svc, "delete from SvcOrderProfitMonth")
        Exec(svc, "update SvcAccount set FinCloseFlag=0")
        ' The HBL close date is moved past the period, but the MBL date still falls in it. The
        ' accounts are still closed.
        Exec(svc, "update SvcHBill set HBLCloseDate='2026-12-05 00:00:00'")
        Assert.True(v.MakeGuanZhang(#11/30/2026 11:59:59 PM#, "202611"))
        Assert.Equal("202611", Scalar(svc, "select Zhangqi from SvcOrderProfitMonth"))
        ' The accounts summed are the accounts closed: by the MBL close date.
        Assert.Equal(3, Scalar(svc, "select count(*) from SvcAccount where FinCloseFlag=1 and Zhangqi='202611'"))
        ' The close time goes to 10800 and the period to 10801.
        Assert.Equal({CObj("2026-11-30 23:59:59"), "202611"}, svc.DB_ExecSelectSQLTable("select SetValue from SystemSet order by SetIndex").Rows.Cast(Of DataRow).Select(Function(r) r(0)).ToArray())
        ' Canceling removes the profit rows and the close flags, and moves 10801 back one period.
        Assert.True(v.CancelGuanZhang("202611"))
        Assert.Equal(0, Scalar(svc, "select count(*) from SvcOrderProfitMonth") + Scalar(svc, "select count(*) from SvcAccount where FinCloseFlag=1"))
        Assert.Equal("202610", Scalar(svc, "select SetValue from SystemSet where SetIndex=10801"))
        Assert.True(v.ResetGuanZhang(#11/30/2026 11:59:59 PM#, "202611"))
        Assert.Equal(1, Scalar(svc, "select count(*) from SvcOrderProfitMonth"))
        ' The login user set by NewService is put in group 038, and this makes GuanZhang refuse
        ' with the read-only message.
        Exec(svc, "insert into SysSetUserGroup values ('0001','038')")
        Assert.False(v.GuanZhang(#11/30/2026#))
        Assert.Equal("对不起，你的权限只读无法操作哦，喵~", v.ErrorMessage)
    End Sub

    <Fact>
    Public Sub VoucherStates_TotalsFinishConfirm()
        Dim svc = Seed()
        AddLines(svc)
        ' All departments are blank, so the 6001 line is missing its required department.
        Exec(svc, "update FinVoucherFee set VouDepartmentNo=''")
        Dim v = Voucher(svc)
        Assert.True(v.SetVoucherCreditDebitAmount(1), v.ErrorMessage)
        Assert.Equal({CObj(100D), 100D}, Row(svc, "select VPayMakeAmount, VPayMakeCreditAmount from FinVoucher").ItemArray)
        Assert.False(v.SetVoucherFinish(1))
        Assert.Equal("6001辅助分公司未填,无法修改完成状态", v.ErrorMessage)
        ' Credit 90 against debit 100 leaves the voucher unbalanced, so finishing it is refused
        ' after the totals are recalculated.
        Exec(svc, "update FinVoucherFee set VouDepartmentNo='01', VouCreditFee=90 where FinFeeTypeNo='6001'")
        Assert.True(v.SetVoucherCreditDebitAmountchange(1), v.ErrorMessage)
        Assert.False(v.SetVoucherFinish(1))
        Assert.Equal("当前凭证的借方金额和贷方金额不平,无法修改完成状态", v.ErrorMessage)
        Exec(svc, "update FinVoucherFee set VouCreditFee=100 where FinFeeTypeNo='6001'")
        Assert.True(v.SetVoucherCreditDebitAmount(1), v.ErrorMessage)
        Assert.True(v.SetVoucherFinish(1), v.ErrorMessage)
        ' Confirming a finished voucher leaves both VOverFlag and VConfirmFlag at 1.
        Assert.True(v.SetVoucherConfirm(1), v.ErrorMessage)
        Assert.Equal({CObj(1), 1}, Row(svc, "select VOverFlag, VConfirmFlag from FinVoucher").ItemArray)
        ' A confirmed voucher cannot be unfinished. Passing 0 to SetVoucherConfirm unconfirms it
        ' first, and then the unfinish succeeds.
        Assert.False(v.SetUNVoucherFinish(1))
        Assert.True(v.SetVoucherConfirm(1, 0), v.ErrorMessage)
        Assert.True(v.SetUNVoucherFinish(1), v.ErrorMessage)
        Assert.Equal(0, Scalar(svc, "select VOverFlag from FinVoucher"))
        ' 5 is not a valid confirm flag.
        Assert.False(v.SetVoucherConfirm(1, 5))
        Assert.Equal("记账标志的值为无效值", v.ErrorMessage)
        ' The calls above write rows to SysAccLog, and four are expected for voucher 1.
        Assert.Equal(4, Scalar(svc, "select count(*) from SysAccLog where VoucherID=1"))
    End Sub

    <Fact>
    Public Sub ToVoild_VoidsEmptyVoucher_RemovesSettlementsAndBankUse()
        Dim svc = Seed()
        ' Voucher 3 has no lines. Bank cash 5 uses 200 of it through the detail row.
        Exec(svc, "insert into FinVoucher (VoucherID, VCdtDbtType, USDExchangRate) values (3,1,1)")
        Exec(svc, "insert into FinBankCash (BankCashID, FeeAmount) values (5,500)")
        Exec(svc, "insert into FinBankCashDtl (BankCashID, VoucherID, FeeAmount) values (5,3,200)")
        AddLines(svc)
        Dim v = Voucher(svc)
        ' 10 of account 2 is settled against voucher 3, so the void has a settlement to undo.
        Assert.True(v.MakeAccountOver(3, 2, 10, #11/30/2026#))
        ' Without group BMS-01 the user cannot void.
        Assert.False(v.ToVoild(3))
        Assert.Equal("对不起，你的权限不足无法作废，请联系财务作废！", v.ErrorMessage)
        Exec(svc, "insert into SysSetUserGroup values ('0001','BMS-01')")
        ' Voucher 1 has the two AddLines lines, so it cannot be voided until they are deleted.
        Assert.False(v.ToVoild(1))
        Assert.Equal("凭证已经存在分录,不能直接作废，请删除分录后再点击作废", v.ErrorMessage)
        ' Voiding sets TransFlag to 1, deletes the settlement and the bank detail, and sets
        ' account 2's settled amount back to 0.
        Assert.True(v.ToVoild(3))
        Assert.Equal(1, Scalar(svc, "select TransFlag from FinVoucher where VoucherID=3"))
        Assert.Equal(0, Scalar(svc, "select count(*) from SysAccOverLog") + Scalar(svc, "select count(*) from FinBankCashDtl"))
        Assert.Equal(0D, Scalar(svc, "select OverFeeAmount from SvcAccount where AccountID=2"))
    End Sub

    <Fact>
    Public Sub getAPAR_EachBalanceOnce()
        Dim svc = Seed()
        ' The openings are 1136 debit 500 and 2140 credit 80, both for C1.
        Exec(svc, "insert into FinMonthlyCloseDetail (CloseYear, CloseMonth, CloseFinItem, CloseFinItemDRType, CloseCurrency, CloseObject, CloseFinOrgAmt) values ('2026','10','1136',0,0,'C1',500),('2026','10','2140',1,0,'C1',80)")
        Exec(svc, "insert into FinVoucher (VoucherID, VoucherDate, VOverFlag) values (4,'2026-11-15 00:00:00',1)")
        ' Both lines are debits: 1136 gives 500 + 40 = 540 on the debit side, and 2140 gives 80 −
        ' 30 = 50 on the credit side.
        Exec(svc, "insert into FinVoucherFee (VoucherID, FinFeeTypeNo, CreditDebitType, FeeAmount, VouObjectNo) values (4,'1136',0,40,'C1'),(4,'2140',0,30,'C1')")
        Dim tab = Voucher(svc).getAPAR(1)
        Assert.Equal("2140 贷 50;1136 借 540", String.Join(";", tab.Rows.Cast(Of DataRow).Select(Function(r) r("closeFinitem") & " " & r("closefinitemdrtype") & " " & r("YBJE"))))
        ' Currency 0 is shown as RMB.
        Assert.Equal("RMB", tab.Rows(0)("CloseCurrency"))
    End Sub

    <Fact>
    Public Sub Helpers_LogCodesDatesEditabilityCopy()
        Dim svc = Seed()
        AddLines(svc)
        Dim v = Voucher(svc)
        v.FinVouLog(svc, 1, "hello")
        Assert.Equal("hello", Scalar(svc, "select OperateNote from SysAccLog where VoucherID=1"))
        ' With argument 1, GetCurr gives USD and Getcdt gives 贷, the same credit label that
        ' getAPAR shows.
        Assert.Equal("USD", v.GetCurr(1))
        Assert.Equal("贷", v.Getcdt(1))
        Exec(svc, "update FinVoucher set VoucherType=1")
        ' With VoucherType 1, a date before the latest voucher's date is refused, and the message
        ' names that date.
        Assert.False(v.GetVouDate(#11/29/2026#, 1))
        Assert.Equal("录入时间小于系统之前的凭证时间，请录入时间不得小于2026-11-30", v.ErrorMessage)
        Assert.True(v.GetVouDate(#11/30/2026#, 1))
        Assert.True(v.ISChange(1))
        Exec(svc, "update FinVoucher set VConfirmFlag=1")
        ' Once VConfirmFlag is set, the voucher is treated as posted and cannot be changed.
        Assert.False(v.ISChange(1))
        Assert.Equal("凭证已记账，无法新增或修改！", v.ErrorMessage)
        Dim lNew As Integer
        ' CopyFin returns the new key through lNew. The copy is type 2, unconfirmed, has an empty
        ' code, and carries both lines.
        Assert.True(v.CopyFin(1, lNew))
        Assert.Equal({CObj(2), 0, ""}, Row(svc, "select VoucherType, VConfirmFlag, VoucherCode from FinVoucher where VoucherID=" & lNew).ItemArray)
        Assert.Equal(2, Scalar(svc, "select count(*) from FinVoucherFee where VoucherID=" & lNew))
    End Sub

    <Fact>
    Public Sub ChangeLoad_RequiredAuxiliaryFields()
        Dim svc = Seed()
        Dim strMsg As String = ""
        ' 6001 needs a department, so an empty one fails and strMsg asks for it.
        Assert.False(FinVoucherFee.ChangeLoad(svc, "6001", "", "", "", "", "", 0, strMsg))
        Assert.Equal("请填写分公司辅助项!", strMsg)
        Assert.True(FinVoucherFee.ChangeLoad(svc, "6001", "01", "", "", "", "", 0, strMsg))
        ' 9999 has no MTFinItem row, so nothing is required and the check passes.
        Assert.True(FinVoucherFee.ChangeLoad(svc, "9999", "", "", "", "", "", 0, strMsg))
        ' An account that needs a project: a line whose project is filled in passes, one without stops.
        Exec(svc, "insert into MTFinItem (FinItemNo, FinItemProjectFlag) values ('5401',1)")
        Assert.True(FinVoucherFee.ChangeLoad(svc, "5401", "", "", "", "", "", AWFMSMainBase.FinBase.FinItemProjectTypeEnum.fipOK, strMsg))
        Assert.False(FinVoucherFee.ChangeLoad(svc, "5401", "", "", "", "", "", 1, strMsg))
        Assert.Equal("请填写项目辅助项!", strMsg)
    End Sub

    <Fact>
    Public Sub MonthClose_BalancesByObject_OpeningsFromThePreviousPeriod()
        Dim svc = Seed()
        AddLines(svc)
        ' Marking the voucher finished lets the month close count its lines.
        Exec(svc, "update FinVoucher set VOverFlag=1")
        Exec(svc, "insert into FinMonthlyCloseDetail (CloseYear, CloseMonth, CloseFinItem, CloseFinItemDRType, CloseObject, CloseDepartment, CloseFinOrgAmt, CloseFinAmt) values ('2026','10','1122',0,'C1','01',500,3500)")
        ' Account 2202 did not move in November: it opens at October's closing and moves 0.
        Exec(svc, "insert into FinMonthlyCloseDetail (CloseYear, CloseMonth, CloseFinItem, CloseFinItemDRType, CloseInitOrgAmt, CloseInitAmt, CloseCRGenOrgAmt, CloseFinOrgAmt, CloseFinRate, CloseFinAmt) values ('2026','10','2202',1,250,250,50,300,1,300)")
        Dim c As New FinMonthlyCloseDetail
        c.SetService(svc)
        ' For 1122/C1/01, the opening of 500 plus the movement of 100 gives a closing of 600.
        Assert.True(c.FinMonthlyClosenewchange("202611"))
        Assert.Equal({CObj("C1"), 500D, 600D}, Row(svc, "select CloseObject, CloseInitOrgAmt, CloseFinOrgAmt from FinMonthlyCloseDetail where CloseMonth='11' and CloseFinItem='1122'").ItemArray)
        ' 2202 opens at October's closing of 300, with no credit movement, and closes at 300.
        Assert.Equal({CObj(300D), 300D, 0D, 300D}, Row(svc, "select CloseInitOrgAmt, CloseInitAmt, CloseCRGenOrgAmt, CloseFinOrgAmt from FinMonthlyCloseDetail where CloseMonth='11' and CloseFinItem='2202'").ItemArray)
        Exec(svc, "delete from FinMonthlyCloseDetail where CloseMonth='11'")
        ' September's row of the same key does not open November; 2202 is carried forward from October.
        Exec(svc, "insert into FinMonthlyCloseDetail (CloseYear, CloseMonth, CloseFinItem, CloseFinItemDRType, CloseObject, CloseDepartment, CloseFinOrgAmt, CloseFinAmt) values ('2026','09','1122',0,'C1','01',400,3000)")
        Assert.True(c.FinMonthlyClose("202611"))
        Assert.Equal({CObj("C1"), 500D, 600D}, Row(svc, "select CloseObject, CloseInitOrgAmt, CloseFinOrgAmt from FinMonthlyCloseDetail where CloseMonth='11' and CloseFinItem='1122'").ItemArray)
        ' Exactly one row is written for this key, so the September row adds nothing.
        Assert.Equal(1, Scalar(svc, "select count(*) from FinMonthlyCloseDetail where CloseMonth='11' and CloseFinItem='1122'"))
        Assert.Equal({CObj(1), 300D}, Row(svc, "select CloseFinItemDRType, CloseFinAmt from FinMonthlyCloseDetail where CloseMonth='11' and CloseFinItem='2202'").ItemArray)
        Exec(svc, "delete from FinMonthlyCloseDetail where CloseMonth in ('09','11')")
        ' This variant also writes December rows, and December's opening is November's closing.
        Assert.True(c.FinMonthlyClosenew("202611"))
        Assert.Equal({CObj("2026"), "12", 100D}, Row(svc, "select CloseYear, CloseMonth, CloseInitOrgAmt from FinMonthlyCloseDetail where CloseMonth='12' and CloseFinItem='1122'").ItemArray)
        ' A group with no November row gets one: its movement and closing.
        Assert.Equal({CObj(100D), 100D}, Row(svc, "select CloseDRGenOrgAmt, CloseFinOrgAmt from FinMonthlyCloseDetail where CloseMonth='11' and CloseFinItem='1122'").ItemArray)

        ' January opens from December of the year before.
        Exec(svc, "update FinVoucher set VoucherDate='2027-01-10 00:00:00'")
        Exec(svc, "update FinMonthlyCloseDetail set CloseYear='2026', CloseMonth='12', CloseFinOrgAmt=700, CloseObject='C1', CloseDepartment='01' where CloseFinItem='1122'")
        Assert.True(c.FinMonthlyClosenewchange("202701"))
        ' January's opening of 700 is December's closing from the year before.
        Assert.Equal(700D, Scalar(svc, "select CloseInitOrgAmt from FinMonthlyCloseDetail where CloseYear='2027' and CloseFinItem='1122'"))
    End Sub

    <Fact>
    Public Sub GetExchRate_LatestRateOnOrBeforeTheDay()
        Dim svc = Seed()
        Exec(svc, "insert into MTAccountingRate (StandardCurrency, AccountingCurrency, AccountingRate, AccountingRateDate) values (1,0,7.1,'2026-11-01 00:00:00'),(1,0,7.2,'2026-11-30 18:00:00'),(1,0,7.3,'2026-12-20 00:00:00')")
        ' The 7.2 rate, timed in the evening of the asked day, still counts. The later 7.3 is
        ' ignored.
        Assert.Equal(7.2D, FinMonthlyCloseDetail.GetExchRate(svc, 1, 0, #11/30/2026#))
        ' Currency 2 has no rate row, so the result is 1.
        Assert.Equal(1D, FinMonthlyCloseDetail.GetExchRate(svc, 2, 0, #11/30/2026#))
    End Sub

End Class
