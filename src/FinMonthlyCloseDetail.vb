' Builds the monthly close detail rows for one accounting period. The period is passed as text
' whose first four characters are the year and last two the month. Each routine sums voucher fees
' into groups that share the same key columns, matches those groups to stored detail rows, and
' writes opening, movement and closing amounts. FinMonthlyClose deletes the period and rebuilds it
' in three SQL passes, saving one record at a time through this instance. FinMonthlyClosenewchange
' and FinMonthlyClosenew match rows in memory and write everything in one batch of insert SQL.
' FinMonthlyClosenew also updates the period's stored rows and queues the next period's opening
' rows, using GetExchRate for rates. Every database call goes through G_objService.
Imports AWSysBase

''' <summary>
''' Extends the base detail record with close routines. Each routine fills the record properties
''' (CloseYear, CloseFinItem, the Init, Gen and Fin amounts, and so on) and then saves them, either
''' one at a time or through GetInsertSQL.
''' </summary>
Public Class FinMonthlyCloseDetail
    Inherits AWFMSMainBase.FinMonthlyCloseDetail

    Public Sub New()
        MyBase.New()
    End Sub


    ''' <summary>
    ''' Holds the message for a failed batch insert in FinMonthlyClosenewchange or
    ''' FinMonthlyClosenew. Nothing here clears it, so once set it stays for the life of the
    ''' instance and takes precedence over the base message.
    ''' </summary>
    Private strErrorMsg As String
    ''' <summary>
    ''' Callers reading through this type see the local batch-insert message first. The base class
    ''' message is only a fallback.
    ''' </summary>
    Public ReadOnly Property ErrorMessage() As String
        Get
            ' A failure that the base class reports is in MyBase.ErrorMessage.
            Return If(String.IsNullOrEmpty(strErrorMsg), MyBase.ErrorMessage, strErrorMsg)
        End Get
    End Property

    ''' <summary>
    ''' Rebuilds every detail row of one period from the previous period's rows and this period's
    ''' voucher fees. Voucher groups that match a previous row inherit its closing as their opening
    ''' (pass 1). Unmatched groups open at zero (pass 2). Previous rows with no movement are carried
    ''' over unchanged (pass 3). Each row is saved as soon as it is filled. The method returns True
    ''' after the three passes whatever the saves report; exceptions from the database calls are not
    ''' caught.
    ''' </summary>
    Public Function FinMonthlyClose(strZhangQi As String) As Boolean
        ' Quotes are doubled because the year and month are pasted into SQL string literals. A
        ' period shorter than four characters yields the whole text as the year.
        Dim strZhangQiYear As String = Left(strZhangQi, 4).Replace("'", "''")
        ' The month keeps the caller's text, for example 03. The SQL compares month(VoucherDate)
        ' with this text, so it depends on the database converting it to a number.
        Dim strZhangQiMonth As String = Right(strZhangQi, 2).Replace("'", "''")
        ' The previous period, whose rows give the openings: January's is December of the year before.
        Dim strLastYear As String = Format(DateSerial(Val(strZhangQiYear), Val(strZhangQiMonth) - 1, 1), "yyyy")
        ' The "MM" format gives two digits, so the previous month is written the same way
        ' CloseMonth is compared in the joins, for example 02 rather than 2.
        Dim strLastMonth As String = Format(DateSerial(Val(strZhangQiYear), Val(strZhangQiMonth) - 1, 1), "MM")
        Dim strSelectSQL As String = "select *" &
            "from FinMonthlyCloseDetail where  CloseYear='" & strZhangQiYear & "' and CloseMonth='" & strZhangQiMonth & "'"
        ' tb is reused as the result of each query below. Only the last query's rows remain in it
        ' when the method returns.
        Dim tb As DataTable
        tb = G_objService.DB_ExecSelectSQLTable(strSelectSQL, False)
        ' Removing the period's stored rows first means rerunning the close rebuilds the period
        ' rather than adding a second set of rows, because every pass below only saves new
        ' records.
        If tb.Rows.Count > 0 Then 'if existing record, delete all 
            G_objService.DB_ExecUpdateSQL("delete FinMonthlyCloseDetail where  CloseYear='" & strZhangQiYear & "' and CloseMonth='" & strZhangQiMonth & "'", False)
        End If

        ' Pass 1 takes voucher groups this period that also match a detail row of the previous
        ' period on all eight key columns. The opening comes from that row.
        strSelectSQL = "select FinMonthlyCloseDetail.CloseFinOrgAmt,FinMonthlyCloseDetail.CloseFinRate,FinMonthlyCloseDetail.CloseFinAmt"
        ' The derived table a holds one row per voucher group in the period. borrow and loan sum
        ' VouDebitFee and VouCreditFee. lastborrow and lastloan sum FeeAmount by CreditDebitType.
        ' CreditDebitType is a grouping column, so at most one of lastborrow and lastloan is
        ' nonzero per group. For example, two type 0 fees of 50 and 70 give lastborrow 120 and
        ' lastloan 0.
        strSelectSQL += ", a.* from FinMonthlyCloseDetail inner join " &
            "(select  FinFeeTypeNo,FeeTypeName,CreditDebitType,CurrencyType,VouCostCenterNo,VouObjectNo,VouDepartmentNo,VouSessionNo," &
            "SUM(VouDebitFee) borrow," &
            "SUM((case when CreditDebitType=0 then FeeAmount else 0 end)) lastborrow," &
            "SUM(VouCreditFee) loan ," &
            "SUM((case when CreditDebitType=1 then FeeAmount else 0 end)) lastloan from FinVoucherFee,FinVoucher " &
            "where FinVoucher.VoucherID=FinVoucherFee.VoucherID " &
            " and year(FinVoucher.VoucherDate)='" & strZhangQiYear & "' and month(FinVoucher.VoucherDate)='" & strZhangQiMonth & "'"
        ' FeeTypeName is a grouping column as well, so one fee type recorded under two names forms
        ' two groups, and each group must match a previous row by name too.
        strSelectSQL += "group by FinFeeTypeNo,FeeTypeName,CreditDebitType,CurrencyType,VouCostCenterNo,VouObjectNo,VouDepartmentNo,VouSessionNo)a on FinMonthlyCloseDetail.CloseFinItem=a.FinFeeTypeNo"
        strSelectSQL += " and FinMonthlyCloseDetail.CloseFinItemName=a.FeeTypeName and FinMonthlyCloseDetail.CloseFinItemDRType=a.CreditDebitType and FinMonthlyCloseDetail.CloseCurrency=a.CurrencyType"
        strSelectSQL += " and FinMonthlyCloseDetail.CloseCostCenter=a.VouCostCenterNo and FinMonthlyCloseDetail.CloseObject=a.VouObjectNo and FinMonthlyCloseDetail.closeDepartment=a.VouDepartmentNo"
        ' With an inner join, the previous-period filter in the ON clause behaves like a WHERE
        ' filter. A group that matches two previous rows on all eight columns produces two saved
        ' rows.
        strSelectSQL += " and FinMonthlyCloseDetail.CloseSession=a.VouSessionNo and FinMonthlyCloseDetail.CloseYear='" & strLastYear & "' and FinMonthlyCloseDetail.CloseMonth='" & strLastMonth & "' "

        tb = G_objService.DB_ExecSelectSQLTable(strSelectSQL, False)
        If Not tb Is Nothing Then
            If tb.Rows.Count > 0 Then
                For intA = 0 To tb.Rows.Count - 1
                    ' This instance is reused as the scratch record for every row saved. After the
                    ' method ends, its properties hold the last row written.
                    MyBase.SetService(G_objService)
                    ' Called before each row is filled, so every value the save uses is assigned
                    ' afresh from the current result row.
                    ClearData(False)
                    CloseYear = strZhangQiYear
                    CloseMonth = strZhangQiMonth
                    CloseFinItem = tb.Rows(intA)("FinFeeTypeNo").ToString
                    CloseFinItemName = tb.Rows(intA)("FeeTypeName").ToString
                    CloseFinItemDRType = tb.Rows(intA)("CreditDebitType").ToString
                    ' Val turns the currency code text into a number. A blank code becomes 0.
                    CloseCurrency = Val(tb.Rows(intA)("CurrencyType").ToString)
                    ' The previous period's closing values become this period's opening. They are
                    ' assigned as text and converted by the property.
                    CloseInitOrgAmt = tb.Rows(intA)("CloseFinOrgAmt").ToString
                    CloseInitRate = tb.Rows(intA)("CloseFinRate").ToString
                    CloseInitAmt = tb.Rows(intA)("CloseFinAmt").ToString
                    ' The Org columns take the FeeAmount sums, and the plain Gen columns take the
                    ' debit and credit fee sums. The closing below keeps the same split.
                    CloseDRGenOrgAmt = Val(tb.Rows(intA)("lastborrow").ToString)
                    CloseDRGenAmt = Val(tb.Rows(intA)("borrow").ToString)
                    CloseCRGenOrgAmt = Val(tb.Rows(intA)("lastloan").ToString)
                    CloseCRGenAmt = Val(tb.Rows(intA)("loan").ToString)
                    ' Both sums are added to the opening without sign. With an opening of 1000, a
                    ' debit of 300 and a credit of 200, CloseFinAmt is 1500.
                    CloseFinOrgAmt = Val(tb.Rows(intA)("lastborrow").ToString) + Val(tb.Rows(intA)("lastloan").ToString) + CloseInitOrgAmt
                    ' CloseFinOrgAmt follows the same pattern with FeeAmount sums. With an opening
                    ' of 500 and a lastborrow of 120, it becomes 620.
                    CloseFinAmt = Val(tb.Rows(intA)("borrow").ToString) + Val(tb.Rows(intA)("loan").ToString) + CloseInitAmt
                    CloseDepartment = tb.Rows(intA)("VouDepartmentNo").ToString
                    CloseSession = tb.Rows(intA)("VouSessionNo").ToString
                    CloseUser = tb.Rows(intA)("VouDepartmentNo").ToString
                    CloseCostCenter = tb.Rows(intA)("VouCostCenterNo").ToString
                    CloseObject = tb.Rows(intA)("VouObjectNo").ToString
                    ' The result of SaveToDB is not checked, so a failed save does not stop the
                    ' loop or change the return value.
                    SaveToDB()
                Next
            End If
        End If
        ' Pass 2 uses the right join with a null MonthlyCloseDetailID to keep only voucher groups
        ' that have no detail row in the previous period. Those groups open at zero with a rate of 1.
        strSelectSQL = "select FinMonthlyCloseDetail.*,"
        ' Selects FinMonthlyCloseDetail.* beside a.*. The voucher-side column names differ from
        ' the detail ones, so the loop reads the group values by their voucher names.
        strSelectSQL += " a.* from FinMonthlyCloseDetail right join " &
        "(select  FinFeeTypeNo,FeeTypeName,CreditDebitType,CurrencyType,VouCostCenterNo,VouObjectNo,VouDepartmentNo,VouSessionNo," &
            "SUM(VouDebitFee) borrow," &
            "SUM((case when CreditDebitType=0 then FeeAmount else 0 end)) lastborrow," &
            "SUM(VouCreditFee) loan ," &
            "SUM((case when CreditDebitType=1 then FeeAmount else 0 end)) lastloan from FinVoucherFee,FinVoucher " &
            "where FinVoucher.VoucherID=FinVoucherFee.VoucherID " &
            " and year(FinVoucher.VoucherDate)='" & strZhangQiYear & "' and month(FinVoucher.VoucherDate)='" & strZhangQiMonth & "'"
        strSelectSQL += " group by FinFeeTypeNo,FeeTypeName,CreditDebitType,CurrencyType,VouCostCenterNo,VouObjectNo,VouDepartmentNo,VouSessionNo)a on FinMonthlyCloseDetail.CloseFinItem=a.FinFeeTypeNo"
        strSelectSQL += " and FinMonthlyCloseDetail.CloseFinItemName=a.FeeTypeName and FinMonthlyCloseDetail.CloseFinItemDRType=a.CreditDebitType and FinMonthlyCloseDetail.CloseCurrency=a.CurrencyType"
        strSelectSQL += " and FinMonthlyCloseDetail.CloseCostCenter=a.VouCostCenterNo and FinMonthlyCloseDetail.CloseObject=a.VouObjectNo and FinMonthlyCloseDetail.closeDepartment=a.VouDepartmentNo"
        ' The previous-period filters sit in the ON clause. A voucher group that only matches a
        ' detail row of some other period therefore still comes back with a null
        ' MonthlyCloseDetailID and is treated as new.
        strSelectSQL += " and FinMonthlyCloseDetail.CloseSession=a.VouSessionNo and FinMonthlyCloseDetail.CloseYear='" & strLastYear & "' and FinMonthlyCloseDetail.CloseMonth='" & strLastMonth & "' where 1=1 and  FinMonthlyCloseDetail.MonthlyCloseDetailID is null"
        tb = G_objService.DB_ExecSelectSQLTable(strSelectSQL, False)
        If Not tb Is Nothing Then
            If tb.Rows.Count > 0 Then
                For intA = 0 To tb.Rows.Count - 1
                    MyBase.SetService(G_objService)
                    ClearData(False)
                    CloseYear = strZhangQiYear
                    CloseMonth = strZhangQiMonth
                    ' Key values come from the voucher group, because the detail columns of these
                    ' rows are all null.
                    CloseFinItem = tb.Rows(intA)("FinFeeTypeNo").ToString
                    CloseFinItemName = tb.Rows(intA)("FeeTypeName").ToString
                    CloseFinItemDRType = tb.Rows(intA)("CreditDebitType").ToString
                    CloseCurrency = Val(tb.Rows(intA)("CurrencyType").ToString)
                    CloseInitOrgAmt = 0
                    CloseInitRate = 1
                    CloseInitAmt = 0
                    CloseDRGenOrgAmt = Val(tb.Rows(intA)("lastborrow").ToString)
                    CloseDRGenAmt = Val(tb.Rows(intA)("borrow").ToString)
                    CloseCRGenOrgAmt = Val(tb.Rows(intA)("lastloan").ToString)
                    CloseCRGenAmt = Val(tb.Rows(intA)("loan").ToString)
                    ' With no opening, the closing is just the period's movement. A group with a
                    ' lastborrow of 300 and no credits closes at 300.
                    CloseFinOrgAmt = Val(tb.Rows(intA)("lastborrow").ToString) + Val(tb.Rows(intA)("lastloan").ToString)
                    CloseFinAmt = Val(tb.Rows(intA)("borrow").ToString) + Val(tb.Rows(intA)("loan").ToString)
                    CloseDepartment = tb.Rows(intA)("VouDepartmentNo").ToString
                    CloseSession = tb.Rows(intA)("VouSessionNo").ToString
                    CloseUser = tb.Rows(intA)("VouDepartmentNo").ToString
                    CloseCostCenter = tb.Rows(intA)("VouCostCenterNo").ToString
                    CloseObject = tb.Rows(intA)("VouObjectNo").ToString
                    SaveToDB()
                Next
            End If
        End If
        ' Pass 3 uses the left join with a null a.FinFeeTypeNo to keep only the previous period's
        ' detail rows that have no voucher movement this period. They are carried forward.
        strSelectSQL = "select FinMonthlyCloseDetail.*,"
        ' Here the previous-period filter is in the WHERE clause. The join first runs against
        ' detail rows of every period, and only previous-period rows with no matching voucher
        ' group survive.
        strSelectSQL += " a.* from FinMonthlyCloseDetail left join " &
        "(select  FinFeeTypeNo,FeeTypeName,CreditDebitType,CurrencyType,VouCostCenterNo,VouObjectNo,VouDepartmentNo,VouSessionNo," &
            "SUM(VouDebitFee) borrow," &
            "SUM((case when CreditDebitType=0 then FeeAmount else 0 end)) lastborrow," &
            "SUM(VouCreditFee) loan ," &
            "SUM((case when CreditDebitType=1 then FeeAmount else 0 end)) lastloan " &
            " from FinVoucherFee,FinVoucher " &
            "where FinVoucher.VoucherID=FinVoucherFee.VoucherID " &
            " and year(FinVoucher.VoucherDate)='" & strZhangQiYear & "' and month(FinVoucher.VoucherDate)='" & strZhangQiMonth & "'"
        strSelectSQL += "group by FinFeeTypeNo,FeeTypeName,CreditDebitType,CurrencyType,VouCostCenterNo,VouObjectNo,VouDepartmentNo,VouSessionNo)a on FinMonthlyCloseDetail.CloseFinItem=a.FinFeeTypeNo"
        strSelectSQL += " and FinMonthlyCloseDetail.CloseFinItemName=a.FeeTypeName and FinMonthlyCloseDetail.CloseFinItemDRType=a.CreditDebitType and FinMonthlyCloseDetail.CloseCurrency=a.CurrencyType"
        strSelectSQL += " and FinMonthlyCloseDetail.CloseCostCenter=a.VouCostCenterNo and FinMonthlyCloseDetail.CloseObject=a.VouObjectNo and FinMonthlyCloseDetail.closeDepartment=a.VouDepartmentNo"
        ' A null a.FinFeeTypeNo means no voucher group of this period matched the row on all eight
        ' columns.
        strSelectSQL += " and FinMonthlyCloseDetail.CloseSession=a.VouSessionNo where 1=1 and  a.FinFeeTypeNo is null and CloseYear='" & strLastYear & "' and CloseMonth='" & strLastMonth & "'"
        tb = G_objService.DB_ExecSelectSQLTable(strSelectSQL, False)
        If Not tb Is Nothing Then
            If tb.Rows.Count > 0 Then
                For intA = 0 To tb.Rows.Count - 1
                    MyBase.SetService(G_objService)
                    ClearData(False)
                    CloseYear = strZhangQiYear
                    CloseMonth = strZhangQiMonth
                    ' Values come from the detail columns, because every a.* column is null in
                    ' these rows.
                    CloseFinItem = tb.Rows(intA)("CloseFinItem").ToString
                    CloseFinItemName = tb.Rows(intA)("CloseFinItemName").ToString
                    CloseFinItemDRType = tb.Rows(intA)("CloseFinItemDRType").ToString
                    CloseCurrency = Val(tb.Rows(intA)("CloseCurrency").ToString)
                    ' Opening, rate and closing all repeat the previous row's closing, so a row
                    ' with a previous closing of 800 opens and closes at 800.
                    CloseInitOrgAmt = Val(tb.Rows(intA)("CloseFinOrgAmt").ToString)
                    CloseInitRate = Val(tb.Rows(intA)("CloseFinRate").ToString)
                    CloseInitAmt = Val(tb.Rows(intA)("CloseFinAmt").ToString)
                    ' No voucher movement was found for these rows, so all four movement amounts
                    ' are zero.
                    CloseDRGenOrgAmt = 0
                    CloseDRGenAmt = 0
                    CloseCRGenOrgAmt = 0
                    CloseCRGenAmt = 0
                    CloseFinOrgAmt = Val(tb.Rows(intA)("CloseFinOrgAmt").ToString)
                    CloseFinAmt = Val(tb.Rows(intA)("CloseFinAmt").ToString)
                    CloseDepartment = tb.Rows(intA)("CloseDepartment").ToString
                    CloseSession = tb.Rows(intA)("CloseSession").ToString
                    CloseUser = tb.Rows(intA)("CloseUser").ToString
                    CloseCostCenter = tb.Rows(intA)("CloseCostCenter").ToString
                    CloseObject = tb.Rows(intA)("CloseObject").ToString
                    SaveToDB()
                Next
            End If
        End If
        ' Reached after the three passes. No failure from an individual save is reflected here.
        Return True
    End Function

    ''' <summary>
    ''' Computes a period close in memory. Only vouchers with VOverFlag=1 are grouped. VouUserNo and
    ''' FinItemProjectType are added to the matching keys. Stored rows of the period are not deleted
    ''' first. All records are written with a single batch of insert SQL. Returns False and sets
    ''' strErrorMsg when that batch fails, otherwise True.
    ''' </summary>
    Public Function FinMonthlyClosenewchange(strZhangQi As String) As Boolean
        Dim strZhangQiYear As String = Left(strZhangQi, 4).Replace("'", "''")
        Dim strZhangQiMonth As String = Right(strZhangQi, 2).Replace("'", "''")
        ' i is a String that holds numbers. Val("03") gives 3, and the subtraction converts back,
        ' so i becomes "2".
        Dim i As String = Val(strZhangQiMonth)
        i = i - 1
        ' January's previous period is December of the year before.
        Dim strLastYear As String = strZhangQiYear
        ' Only a month of 01 reaches 0 here. The previous year is then the current year minus one,
        ' stored as text.
        If i = 0 Then i = 12 : strLastYear = Val(strZhangQiYear) - 1
        Dim strZhangQiLastMonth As String
        ' The text i is compared numerically. For example, 11 stays "11" and 2 becomes "02", so
        ' the month matches the two-digit CloseMonth text.
        If i >= 10 Then
            strZhangQiLastMonth = i
        Else
            strZhangQiLastMonth = "0" & i
        End If
        ' CreditDebitType is a grouping column again, so lastborrow and lastloan are not both
        ' nonzero in one group. The ten grouping columns are the match keys used below.
        Dim strSelectSQL As String = " select  FinFeeTypeNo,FeeTypeName,CreditDebitType,CurrencyType,VouCostCenterNo,VouObjectNo,VouUserNo,FinItemProjectType,VouDepartmentNo,VouSessionNo," &
            "SUM(VouDebitFee) borrow," &
            "SUM((case when CreditDebitType=0 then FeeAmount else 0 end)) lastborrow," &
            "SUM(VouCreditFee) loan ," &
            "SUM((case when CreditDebitType=1 then FeeAmount else 0 end)) lastloan " &
            " from FinVoucherFee,FinVoucher " &
            "where FinVoucher.VoucherID=FinVoucherFee.VoucherID and finvoucher.VOverFlag=1" &
            " and year(FinVoucher.VoucherDate)='" & strZhangQiYear & "' and month(FinVoucher.VoucherDate)='" & strZhangQiMonth & "'" &
            "group by FinFeeTypeNo,FeeTypeName,CreditDebitType,CurrencyType,VouCostCenterNo,VouObjectNo,VouDepartmentNo,VouSessionNo,VouUserNo,FinItemProjectType"
        Dim tb As DataTable
        tb = G_objService.DB_ExecSelectSQLTable(strSelectSQL, False)

        'leftjoin
        strSelectSQL = "select *,0 as ltype from FinMonthlyCloseDetail where closeYear='" & strLastYear & "' and CloseMonth='" & strZhangQiLastMonth & "'"
        Dim tbAll As DataTable = G_objService.DB_ExecSelectSQLTable(strSelectSQL, False)
        ' ths collects every record to insert. Nothing is written until the batch at the end.
        Dim ths As New ArrayList
        For Each oRow As DataRow In tb.Rows
            ' Keys are trimmed or converted with SB_MyTrim and SB_MyVal on both sides, so padding
            ' or number-versus-text differences do not prevent a match. The query is deferred, so
            ' ep.Count and each ep.First() run the filter again over tbAll.
            Dim ep = From q As DataRow In tbAll
                     Where G_objService.SB_MyTrim(q.Field(Of String)("CloseFinItem")) = G_objService.SB_MyTrim(oRow("FinFeeTypeNo")) And _
                     G_objService.SB_MyTrim(q.Field(Of String)("CloseFinItemName")) = G_objService.SB_MyTrim(oRow("FeeTypeName")) And _
                    G_objService.SB_MyVal(q.Field(Of Integer)("CloseFinItemDRType")) = G_objService.SB_MyVal(oRow("CreditDebitType")) And _
                    G_objService.SB_MyVal(q.Field(Of Integer)("CloseCurrency")) = G_objService.SB_MyVal(oRow("CurrencyType")) And _
                    G_objService.SB_MyTrim(q.Field(Of String)("CloseCostCenter")) = G_objService.SB_MyTrim(oRow("VouCostCenterNo")) And _
                    G_objService.SB_MyTrim(q.Field(Of String)("CloseObject")) = G_objService.SB_MyTrim(oRow("VouObjectNo")) And _
                    G_objService.SB_MyTrim(q.Field(Of String)("closeDepartment")) = G_objService.SB_MyTrim(oRow("VouDepartmentNo")) And _
                    G_objService.SB_MyTrim(q.Field(Of String)("CloseSession")) = G_objService.SB_MyTrim(oRow("VouSessionNo")) And _
                    G_objService.SB_MyTrim(q.Field(Of String)("CloseUser")) = G_objService.SB_MyTrim(oRow("VouUserNo")) And _
                    G_objService.SB_MyTrim(q.Field(Of Integer)("FinItemProjectType")) = G_objService.SB_MyTrim(oRow("FinItemProjectType"))
                     Select q

            ' When several previous rows match, only the first one is used for the opening and
            ' flagged. The others keep ltype 0 and are carried forward separately.
            If ep.Count > 0 Then

                ' A new record is created per row, unlike FinMonthlyClose, which reuses this
                ' instance. Each one needs SetService so it can build its insert SQL.
                Dim bklfinremote As New FinMonthlyCloseDetail
                bklfinremote.SetService(G_objService)
                bklfinremote.CloseYear = strZhangQiYear
                bklfinremote.CloseMonth = strZhangQiMonth
                bklfinremote.CloseFinItem = oRow("FinFeeTypeNo").ToString
                bklfinremote.CloseFinItemName = oRow("FeeTypeName").ToString
                bklfinremote.CloseFinItemDRType = oRow("CreditDebitType").ToString
                bklfinremote.CloseCurrency = Val(oRow("CurrencyType").ToString)
                ' The opening amounts and rate come from the first matching previous row's closing
                ' columns.
                bklfinremote.CloseInitOrgAmt = ep.First().Field(Of Decimal)("CloseFinOrgAmt")
                bklfinremote.CloseInitRate = ep.First().Field(Of Decimal)("CloseFinRate")
                bklfinremote.CloseInitAmt = ep.First().Field(Of Decimal)("CloseFinAmt")
                'y本期
                bklfinremote.CloseDRGenOrgAmt = Val(oRow("lastborrow").ToString)
                bklfinremote.CloseDRGenAmt = Val(oRow("borrow").ToString)
                bklfinremote.CloseCRGenOrgAmt = Val(oRow("lastloan").ToString)
                bklfinremote.CloseCRGenAmt = Val(oRow("loan").ToString)
                'y累计
                bklfinremote.CloseFinOrgAmt = Val(oRow("lastborrow").ToString) + Val(oRow("lastloan").ToString) + bklfinremote.CloseInitOrgAmt
                bklfinremote.CloseFinRate = 1
                bklfinremote.CloseFinAmt = Val(oRow("borrow").ToString) + Val(oRow("loan").ToString) + bklfinremote.CloseInitAmt
                bklfinremote.CloseDepartment = oRow("VouDepartmentNo").ToString
                bklfinremote.CloseSession = oRow("VouSessionNo").ToString
                bklfinremote.CloseUser = oRow("VouUserNo").ToString
                bklfinremote.CloseCostCenter = oRow("VouCostCenterNo").ToString
                bklfinremote.CloseObject = oRow("VouObjectNo").ToString
                bklfinremote.FinItemProjectType = oRow("FinItemProjectType").ToString
                ths.Add(bklfinremote)
                ' Writing 1 into the DataRow flags it in tbAll itself, so the carry-forward query
                ' below skips it.
                ep.First()("ltype") = 1
            Else
                ' No previous row matched this group, so it opens at zero with rate 1 and closes
                ' at its own movement.
                Dim bklfinremote As New FinMonthlyCloseDetail
                bklfinremote.SetService(G_objService)
                bklfinremote.CloseYear = strZhangQiYear
                bklfinremote.CloseMonth = strZhangQiMonth
                bklfinremote.CloseFinItem = oRow("FinFeeTypeNo").ToString
                bklfinremote.CloseFinItemName = oRow("FeeTypeName").ToString
                bklfinremote.CloseFinItemDRType = oRow("CreditDebitType").ToString
                bklfinremote.CloseCurrency = Val(oRow("CurrencyType").ToString)
                bklfinremote.CloseInitOrgAmt = 0
                bklfinremote.CloseInitRate = 1
                bklfinremote.CloseInitAmt = 0
                'y本期
                bklfinremote.CloseDRGenOrgAmt = Val(oRow("lastborrow").ToString)
                bklfinremote.CloseDRGenAmt = Val(oRow("borrow").ToString)
                bklfinremote.CloseCRGenOrgAmt = Val(oRow("lastloan").ToString)
                bklfinremote.CloseCRGenAmt = Val(oRow("loan").ToString)
                'y累计
                bklfinremote.CloseFinOrgAmt = Val(oRow("lastborrow").ToString) + Val(oRow("lastloan").ToString)
                bklfinremote.CloseFinRate = 1
                bklfinremote.CloseFinAmt = Val(oRow("borrow").ToString) + Val(oRow("loan").ToString)
                bklfinremote.CloseDepartment = oRow("VouDepartmentNo").ToString
                bklfinremote.CloseSession = oRow("VouSessionNo").ToString
                bklfinremote.CloseUser = oRow("VouUserNo").ToString
                bklfinremote.CloseCostCenter = oRow("VouCostCenterNo").ToString
                bklfinremote.CloseObject = oRow("VouObjectNo").ToString
                bklfinremote.FinItemProjectType = oRow("FinItemProjectType").ToString
                ths.Add(bklfinremote)
            End If
        Next

        ' Previous rows still flagged 0 had no movement this period. They open at their previous
        ' closing, move 0 and keep that closing.
        Dim tjlb = From r As DataRow In tbAll
                   Where r.Field(Of Integer)("ltype") = 0
                   Select r
        ' ToList runs the ltype query once, after all flags have been set by the loop above.
        tjlb.ToList.ForEach(Sub(oRow)

                                Dim bklfinremote As New FinMonthlyCloseDetail
                                bklfinremote.SetService(G_objService)
                                bklfinremote.CloseYear = strZhangQiYear
                                bklfinremote.CloseMonth = strZhangQiMonth
                                bklfinremote.CloseFinItem = oRow("CloseFinItem").ToString
                                bklfinremote.CloseFinItemName = oRow("CloseFinItemName").ToString
                                bklfinremote.CloseFinItemDRType = oRow("CloseFinItemDRType").ToString
                                bklfinremote.CloseCurrency = Val(oRow("CloseCurrency").ToString)
                                ' Carried-forward rows open at the previous closing, assigned as
                                ' text and converted by the property.
                                bklfinremote.CloseInitOrgAmt = oRow("CloseFinOrgAmt").ToString
                                bklfinremote.CloseInitRate = oRow("CloseFinRate").ToString
                                bklfinremote.CloseInitAmt = oRow("CloseFinAmt").ToString
                                'y本期
                                bklfinremote.CloseDRGenOrgAmt = 0
                                bklfinremote.CloseDRGenAmt = 0
                                bklfinremote.CloseCRGenOrgAmt = 0
                                bklfinremote.CloseCRGenAmt = 0
                                'y累计
                                bklfinremote.CloseFinOrgAmt = Val(oRow("CloseFinOrgAmt").ToString)
                                ' The closing rate is reset to 1, while the opening keeps the
                                ' previous row's CloseFinRate.
                                bklfinremote.CloseFinRate = 1
                                bklfinremote.CloseFinAmt = Val(oRow("CloseFinAmt").ToString)
                                bklfinremote.CloseDepartment = oRow("CloseDepartment").ToString
                                bklfinremote.CloseSession = oRow("CloseSession").ToString
                                bklfinremote.CloseUser = oRow("CloseUser").ToString
                                bklfinremote.CloseCostCenter = oRow("CloseCostCenter").ToString
                                bklfinremote.CloseObject = oRow("CloseObject").ToString
                                bklfinremote.FinItemProjectType = oRow("FinItemProjectType").ToString
                                ths.Add(bklfinremote)
                            End Sub)

        'sql条件组件
        Dim sbz As New System.Text.StringBuilder
        ' One insert statement per collected record, each on its own line, goes into a single SQL
        ' text.
        For Each of1 As FinMonthlyCloseDetail In ths
            sbz.AppendLine(of1.GetInsertSQL)
        Next

        ' Only this batch reports failure. On failure nothing from ths has been saved by this
        ' method, because no record was saved individually.
        If Not G_objService.DB_ExecUpdateSQL(sbz.ToString, False) Then
            strErrorMsg = "科目明细保存操作失败,请联系系统管理员查看后台数据库执行错误日志"
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Closes the given period and prepares the next one. Vouchers with VOverFlag=1 are grouped
    ''' with their item's name and side from mtfinitem. Matching stored rows of this period get
    ''' movements and a signed closing and are saved in place. New rows for the next period, opening
    ''' at this period's closing, are queued along with rows for unmatched groups. The queue is
    ''' written in one batch. Returns False and sets strErrorMsg if that batch fails.
    ''' </summary>
    Public Function FinMonthlyClosenew(strZhangQi As String) As Boolean

        Dim strZhangQiYear As String = Left(strZhangQi, 4).Replace("'", "''")
        Dim strZhangQiMonth As String = Right(strZhangQi, 2).Replace("'", "''")
        ' i is text holding the numeric month, for example "3" from "03". The comparisons below
        ' convert it back to a number.
        Dim i As String = Val(strZhangQiMonth)

        Dim strZhangQiYearnext As String = ""
        Dim strZhangQiMonthnext As String = ""
        ' December rolls over to month 01 of the next year.
        If i = 12 Then
            strZhangQiYearnext = Val(strZhangQiYear) + 1
            strZhangQiMonthnext = "01"
        Else
            ' For example, "03" becomes 4 and then "04", and "09" becomes 10 and stays "10",
            ' keeping the two-digit form used in CloseMonth.
            i = i + 1
            strZhangQiMonthnext = i
            If strZhangQiMonthnext >= 10 Then
                strZhangQiMonthnext = i
            Else
                strZhangQiMonthnext = "0" & i
            End If
            strZhangQiYearnext = strZhangQiYear
        End If

        ' CreditDebitType is not grouped here, only used inside the sums. A group can therefore
        ' have both lastborrow and lastloan nonzero. FinItemCDType, the item's side from
        ' mtfinitem, decides how they net.
        Dim strSelectSQL As String = " select  FinFeeTypeNo,FinItemNameC,FinItemCDType,CurrencyType,VouCostCenterNo,VouObjectNo,VouUserNo,FinItemProjectType,VouDepartmentNo,VouSessionNo," &
            "SUM(VouDebitFee) borrow," &
            "SUM((case when CreditDebitType=0 then FeeAmount else 0 end)) lastborrow," &
            "SUM(VouCreditFee) loan ," &
            "SUM((case when CreditDebitType=1 then FeeAmount else 0 end)) lastloan " &
            " from FinVoucherFee,FinVoucher ,mtfinitem " &
            "where mtfinitem.finitemno=finvoucherfee.FinFeeTypeNo and " &
            " FinVoucher.VoucherID=FinVoucherFee.VoucherID and finvoucher.VOverFlag=1 and year(FinVoucher.VoucherDate)='" & strZhangQiYear & "' and month(FinVoucher.VoucherDate)='" & strZhangQiMonth & "' " &
            " group by FinFeeTypeNo,FinItemNameC,FinItemCDType,CurrencyType,VouCostCenterNo,VouObjectNo,VouDepartmentNo,VouSessionNo,VouUserNo,FinItemProjectType"

        Dim tb As DataTable
        tb = G_objService.DB_ExecSelectSQLTable(strSelectSQL, False)

        'leftjoin
        strSelectSQL = "select *,0 as ltype from FinMonthlyCloseDetail where closeYear='" & strZhangQiYear & "' and CloseMonth='" & strZhangQiMonth & "'    "
        Dim tbAll As DataTable = G_objService.DB_ExecSelectSQLTable(strSelectSQL, False)
        Dim ths As New ArrayList
        For Each oRow As DataRow In tb.Rows
            ' The match uses eight keys and leaves out item name and side, which come from
            ' mtfinitem by item number.
            Dim ep = From q As DataRow In tbAll
                     Where G_objService.SB_MyTrim(q.Field(Of String)("CloseFinItem")) = G_objService.SB_MyTrim(oRow("FinFeeTypeNo")) And
                    G_objService.SB_MyVal(q.Field(Of Integer)("CloseCurrency")) = G_objService.SB_MyVal(oRow("CurrencyType")) And
                    G_objService.SB_MyTrim(q.Field(Of String)("CloseCostCenter")) = G_objService.SB_MyTrim(oRow("VouCostCenterNo")) And
                    G_objService.SB_MyTrim(q.Field(Of String)("CloseObject")) = G_objService.SB_MyTrim(oRow("VouObjectNo")) And
                    G_objService.SB_MyTrim(q.Field(Of String)("closeDepartment")) = G_objService.SB_MyTrim(oRow("VouDepartmentNo")) And
                    G_objService.SB_MyTrim(q.Field(Of String)("CloseSession")) = G_objService.SB_MyTrim(oRow("VouSessionNo")) And
                    G_objService.SB_MyTrim(q.Field(Of String)("CloseUser")) = G_objService.SB_MyTrim(oRow("VouUserNo")) And
                    G_objService.SB_MyVal(q.Field(Of Integer)("FinItemProjectType")) = G_objService.SB_MyVal(oRow("FinItemProjectType"))
                     Select q

            If ep.Count > 0 Then
                Dim bfinremote As New FinMonthlyCloseDetail
                bfinremote.SetService(G_objService)
                ' The first matching row's ID is reloaded through LoadFromDB, so the update starts
                ' from the stored record and not from the snapshot in tbAll.
                Dim zjid As Integer = Val(ep.First().Field(Of Integer)("MonthlyCloseDetailID"))
                If bfinremote.LoadFromDB(zjid) Then

                    ' Movements replace rather than add to the stored values, so rerunning the
                    ' close for a period recomputes them instead of doubling them.
                    bfinremote.CloseDRGenOrgAmt = Val(oRow("lastborrow").ToString)
                    bfinremote.CloseDRGenAmt = Val(oRow("borrow").ToString)
                    bfinremote.CloseCRGenOrgAmt = Val(oRow("lastloan").ToString)
                    bfinremote.CloseCRGenAmt = Val(oRow("loan").ToString)
                    ' Side 0 nets debit minus credit, and any other side nets credit minus debit.
                    ' With an opening of 1000, a debit of 300 and a credit of 200, side 0 closes
                    ' at 1100 and side 1 at 900.
                    If Val(oRow("FinItemCDType")) = 0 Then
                        bfinremote.CloseFinOrgAmt = Val(oRow("lastborrow").ToString) - Val(oRow("lastloan").ToString) + bfinremote.CloseInitOrgAmt
                        bfinremote.CloseFinAmt = Val(oRow("borrow").ToString) - Val(oRow("loan").ToString) + bfinremote.CloseInitAmt
                    Else
                        bfinremote.CloseFinOrgAmt = Val(oRow("lastloan").ToString) - Val(oRow("lastborrow").ToString) + bfinremote.CloseInitOrgAmt
                        bfinremote.CloseFinAmt = Val(oRow("loan").ToString) - Val(oRow("borrow").ToString) + bfinremote.CloseInitAmt
                    End If

                    ' The closing rate is the latest rate from currency 0 to the row's currency on
                    ' or before the current time, not the period end.
                    bfinremote.CloseFinRate = GetExchRate(G_objService, 0, Val(oRow("CurrencyType").ToString), Now)
                    bfinremote.SaveToDB()
                    ' The row is flagged only when LoadFromDB succeeds. A row that fails to load
                    ' keeps ltype 0 and is handled again by the carry-forward step.
                    ep.First()("ltype") = 1
                End If

                ' bfinremote is not cleared before being refilled for the next period, so any
                ' property not reassigned below still holds what LoadFromDB read.
                bfinremote.CloseYear = strZhangQiYearnext
                bfinremote.CloseMonth = strZhangQiMonthnext
                bfinremote.CloseFinItem = oRow("FinFeeTypeNo").ToString
                bfinremote.CloseFinItemName = oRow("FinItemNameC").ToString
                bfinremote.CloseFinItemDRType = oRow("FinItemCDType").ToString
                bfinremote.CloseCurrency = Val(oRow("CurrencyType").ToString)
                bfinremote.CloseInitRate = GetExchRate(G_objService, 0, Val(oRow("CurrencyType").ToString), Now)
                If Val(oRow("FinItemCDType")) = 0 Then
                    'y初始
                    bfinremote.CloseInitOrgAmt = Val(oRow("lastborrow").ToString) - Val(oRow("lastloan").ToString) + bfinremote.CloseInitOrgAmt
                    bfinremote.CloseInitAmt = Val(oRow("borrow").ToString) - Val(oRow("loan").ToString) + bfinremote.CloseInitAmt
                Else
                    bfinremote.CloseInitOrgAmt = Val(oRow("lastloan").ToString) - Val(oRow("lastborrow").ToString) + bfinremote.CloseInitOrgAmt
                    bfinremote.CloseInitAmt = Val(oRow("loan").ToString) - Val(oRow("borrow").ToString) + bfinremote.CloseInitAmt
                End If
                'y本期
                bfinremote.CloseDRGenOrgAmt = 0
                bfinremote.CloseDRGenAmt = 0
                bfinremote.CloseCRGenOrgAmt = 0
                bfinremote.CloseCRGenAmt = 0
                'y累计
                bfinremote.CloseFinOrgAmt = 0
                bfinremote.CloseFinRate = 1
                bfinremote.CloseFinAmt = 0

                bfinremote.CloseDepartment = oRow("VouDepartmentNo").ToString
                bfinremote.CloseSession = oRow("VouSessionNo").ToString
                bfinremote.CloseUser = oRow("VouUserNo").ToString
                bfinremote.CloseCostCenter = oRow("VouCostCenterNo").ToString
                bfinremote.CloseObject = oRow("VouObjectNo").ToString
                bfinremote.FinItemProjectType = oRow("FinItemProjectType").ToString
                ths.Add(bfinremote)

            Else

                ' This voucher group has no row for this period. A next-period row is built whose
                ' opening is this period's net movement alone, for example a debit of 300 and a
                ' credit of 200 give 100 for type 0. This period's row, queued below, opens at zero,
                ' carries the movement and closes at that net.
                Dim klfinremote As New FinMonthlyCloseDetail
                klfinremote.SetService(G_objService)
                klfinremote.ClearData(False)
                klfinremote.CloseYear = strZhangQiYearnext
                klfinremote.CloseMonth = strZhangQiMonthnext
                klfinremote.CloseFinItem = oRow("FinFeeTypeNo").ToString
                klfinremote.CloseFinItemName = oRow("FinItemNameC").ToString
                klfinremote.CloseFinItemDRType = oRow("FinItemCDType").ToString
                klfinremote.CloseCurrency = Val(oRow("CurrencyType").ToString)
                ' The next opening rate comes from GetExchRate, and the current row's closing rate
                ' copies it below.
                klfinremote.CloseInitRate = GetExchRate(G_objService, 0, Val(oRow("CurrencyType").ToString), Now)
                If Val(oRow("FinItemCDType")) = 0 Then
                    'y初始
                    klfinremote.CloseInitOrgAmt = Val(oRow("lastborrow").ToString) - Val(oRow("lastloan").ToString)
                    klfinremote.CloseInitAmt = Val(oRow("borrow").ToString) - Val(oRow("loan").ToString)
                Else
                    klfinremote.CloseInitOrgAmt = Val(oRow("lastloan").ToString) - Val(oRow("lastborrow").ToString)
                    klfinremote.CloseInitAmt = Val(oRow("loan").ToString) - Val(oRow("borrow").ToString)
                End If

                'y本期
                klfinremote.CloseDRGenOrgAmt = 0
                klfinremote.CloseDRGenAmt = 0
                klfinremote.CloseCRGenOrgAmt = 0
                klfinremote.CloseCRGenAmt = 0
                'y累计
                klfinremote.CloseFinOrgAmt = 0
                klfinremote.CloseFinRate = 1
                klfinremote.CloseFinAmt = 0
                klfinremote.CloseDepartment = oRow("VouDepartmentNo").ToString
                klfinremote.CloseSession = oRow("VouSessionNo").ToString
                klfinremote.CloseUser = oRow("VouUserNo").ToString
                klfinremote.CloseCostCenter = oRow("VouCostCenterNo").ToString
                klfinremote.CloseObject = oRow("VouObjectNo").ToString
                klfinremote.FinItemProjectType = oRow("FinItemProjectType").ToString
                ths.Add(klfinremote)
                Dim nowfinremote As New FinMonthlyCloseDetail
                nowfinremote.SetService(G_objService)
                nowfinremote.ClearData(False)
                nowfinremote.CloseYear = strZhangQiYear
                nowfinremote.CloseMonth = strZhangQiMonth
                nowfinremote.CloseFinItem = klfinremote.CloseFinItem
                nowfinremote.CloseFinItemName = klfinremote.CloseFinItemName
                nowfinremote.CloseFinItemDRType = klfinremote.CloseFinItemDRType
                nowfinremote.CloseCurrency = klfinremote.CloseCurrency
                ' Opening amounts are not set on this record, so they keep whatever ClearData
                ' left.
                nowfinremote.CloseInitRate = 1
                'y本期
                nowfinremote.CloseDRGenOrgAmt = Val(oRow("lastborrow").ToString)
                nowfinremote.CloseDRGenAmt = Val(oRow("borrow").ToString)
                nowfinremote.CloseCRGenOrgAmt = Val(oRow("lastloan").ToString)
                nowfinremote.CloseCRGenAmt = Val(oRow("loan").ToString)
                'y累计
                nowfinremote.CloseFinOrgAmt = klfinremote.CloseInitOrgAmt
                nowfinremote.CloseFinRate = klfinremote.CloseInitRate
                nowfinremote.CloseFinAmt = klfinremote.CloseInitAmt
                nowfinremote.CloseDepartment = klfinremote.CloseDepartment
                nowfinremote.CloseSession = klfinremote.CloseSession
                nowfinremote.CloseUser = klfinremote.CloseUser
                nowfinremote.CloseCostCenter = klfinremote.CloseCostCenter
                nowfinremote.CloseObject = klfinremote.CloseObject
                nowfinremote.FinItemProjectType = klfinremote.FinItemProjectType
                ths.Add(nowfinremote)
            End If
        Next

        ' These are stored rows with no voucher group this period, plus any matched row whose
        ' LoadFromDB failed.
        Dim tjlb = From r As DataRow In tbAll
                   Where r.Field(Of Integer)("ltype") = 0
                   Select r
        tjlb.ToList.ForEach(Sub(oRow)
                                Dim bfinremote As New FinMonthlyCloseDetail
                                bfinremote.SetService(G_objService)
                                ' A stored row with no movement closes at its own opening and is
                                ' saved. The same object is then cleared and refilled as the next
                                ' period's row.
                                If bfinremote.LoadFromDB(CInt(Val(oRow("MonthlyCloseDetailID")))) Then
                                    bfinremote.CloseDRGenOrgAmt = 0
                                    bfinremote.CloseDRGenAmt = 0
                                    bfinremote.CloseCRGenOrgAmt = 0
                                    bfinremote.CloseCRGenAmt = 0
                                    bfinremote.CloseFinOrgAmt = bfinremote.CloseInitOrgAmt
                                    bfinremote.CloseFinRate = bfinremote.CloseInitRate
                                    bfinremote.CloseFinAmt = bfinremote.CloseInitAmt
                                    bfinremote.SaveToDB()
                                    bfinremote.ClearData(False)
                                    bfinremote.CloseYear = strZhangQiYearnext
                                    bfinremote.CloseMonth = strZhangQiMonthnext
                                    bfinremote.CloseFinItem = oRow("CloseFinItem").ToString
                                    bfinremote.CloseFinItemName = oRow("CloseFinItemName").ToString
                                    bfinremote.CloseFinItemDRType = oRow("CloseFinItemDRType").ToString
                                    bfinremote.CloseCurrency = Val(oRow("CloseCurrency").ToString)
                                    ' The next opening is read from the tbAll snapshot. With no
                                    ' movement, it equals the closing just saved, for example 800
                                    ' opening and closing gives 800 next.
                                    bfinremote.CloseInitOrgAmt = Val(oRow("CloseInitOrgAmt").ToString)
                                    bfinremote.CloseInitRate = Val(oRow("CloseInitRate").ToString)
                                    bfinremote.CloseInitAmt = Val(oRow("CloseInitAmt").ToString)
                                    'y本期
                                    bfinremote.CloseDRGenOrgAmt = 0
                                    bfinremote.CloseDRGenAmt = 0
                                    bfinremote.CloseCRGenOrgAmt = 0
                                    bfinremote.CloseCRGenAmt = 0
                                    bfinremote.CloseDepartment = oRow("CloseDepartment").ToString
                                    bfinremote.CloseSession = oRow("CloseSession").ToString
                                    bfinremote.CloseUser = oRow("CloseUser").ToString
                                    bfinremote.CloseCostCenter = oRow("CloseCostCenter").ToString
                                    bfinremote.CloseObject = oRow("CloseObject").ToString
                                    bfinremote.FinItemProjectType = oRow("FinItemProjectType").ToString
                                    ths.Add(bfinremote)
                                Else
                                    ' If the stored row cannot be loaded, it is left unchanged,
                                    ' but the next-period row is still queued from the snapshot
                                    ' values.
                                    bfinremote.ClearData(False)
                                    bfinremote.CloseYear = strZhangQiYearnext
                                    bfinremote.CloseMonth = strZhangQiMonthnext
                                    bfinremote.CloseFinItem = oRow("CloseFinItem").ToString
                                    bfinremote.CloseFinItemName = oRow("CloseFinItemName").ToString
                                    bfinremote.CloseFinItemDRType = oRow("CloseFinItemDRType").ToString
                                    bfinremote.CloseCurrency = Val(oRow("CloseCurrency").ToString)
                                    bfinremote.CloseInitOrgAmt = Val(oRow("CloseInitOrgAmt").ToString)
                                    bfinremote.CloseInitRate = Val(oRow("CloseInitRate").ToString)
                                    bfinremote.CloseInitAmt = Val(oRow("CloseInitAmt").ToString)
                                    'y本期
                                    bfinremote.CloseDRGenOrgAmt = 0
                                    bfinremote.CloseDRGenAmt = 0
                                    bfinremote.CloseCRGenOrgAmt = 0
                                    bfinremote.CloseCRGenAmt = 0
                                    bfinremote.CloseDepartment = oRow("CloseDepartment").ToString
                                    bfinremote.CloseSession = oRow("CloseSession").ToString
                                    bfinremote.CloseUser = oRow("CloseUser").ToString
                                    bfinremote.CloseCostCenter = oRow("CloseCostCenter").ToString
                                    bfinremote.CloseObject = oRow("CloseObject").ToString
                                    bfinremote.FinItemProjectType = oRow("FinItemProjectType").ToString
                                    ths.Add(bfinremote)
                                End If
                            End Sub)

        'sql条件组件
        Dim sbz As New System.Text.StringBuilder
        ' All next-period rows and new current-period rows go out together. The in-place updates
        ' above were already saved one by one.
        For Each of1 As FinMonthlyCloseDetail In ths
            sbz.AppendLine(of1.GetInsertSQL)
        Next

        ' A failure here leaves those earlier SaveToDB updates in place, so only the queued
        ' inserts are affected.
        If Not G_objService.DB_ExecUpdateSQL(sbz.ToString, False) Then
            strErrorMsg = "科目明细保存操作失败,请联系系统管理员查看后台数据库执行错误日志"
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Returns the most recent accounting rate from lMyCurrFrom to lMyCurrTo dated on or before
    ''' dtMyDate. The result is 1 when no rate is found or the stored rate is null or zero. The
    ''' query is built only when strMyDepartmentNo is blank, and every call in this class omits it.
    ''' </summary>
    Public Shared Function GetExchRate(G_objService As AWSysBase.SysServer, lMyCurrFrom As Integer, lMyCurrTo As Integer, dtMyDate As Date, Optional strMyDepartmentNo As String = "") As Decimal
        Dim dtaRate As Decimal = 1
        Dim strSQL As String = ""
        If strMyDepartmentNo.Trim.Length = 0 Then
            ' The date is formatted as the end of its day, so a rate recorded at any time that day
            ' qualifies. Ordering by date descending with top 1 picks the newest. With rates dated
            ' the 1st and the 20th and dtMyDate on the 15th, the rate from the 1st is used.
            strSQL = "select top 1 isnull(AccountingRate,1) as Rate from MTAccountingRate  " &
                " where StandardCurrency =" & lMyCurrFrom & " and AccountingCurrency =" & lMyCurrTo &
                " and AccountingRateDate<='" & Format(dtMyDate, "yyyy-MM-dd 23:59:59") & "' order by AccountingRateDate desc"
        End If
        Dim tb As DataTable = G_objService.DB_ExecSelectSQLTable(strSQL, False)
        If Not tb Is Nothing Then
            If tb.Rows.Count > 0 Then
                ' Only the first row is read, because the query asks for one.
                dtaRate = G_objService.SB_MyVal(tb.Rows(0)("Rate"))
            End If
        End If
        ' A zero rate would wipe out converted amounts, so it is replaced by 1, the same value
        ' used when no row is found.
        dtaRate = IIf(dtaRate = 0, 1, dtaRate)
        Return dtaRate
    End Function

End Class
