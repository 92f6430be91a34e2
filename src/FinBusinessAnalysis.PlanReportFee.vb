Imports AWSysBase
Imports AWFMSMainBase
Imports Fennoza.MainBaseCode
Imports System.Data.OleDb
Imports Newtonsoft.Json
Imports System.Linq.Expressions
Imports Fennoza.AWSysScript
Imports AWSvcMain


Partial Public Class FinBusinessAnalysis
    Inherits SvcHBill

  
    ''' <summary>
    ''' Builds a month-by-month fee comparison table for a range of months within one year. It
    ''' returns False with a message in Eorr when the range is invalid, and otherwise True with the
    ''' table in dt. The inputs give five date filters, eight SQL queries run through G_objService,
    ''' and their results are folded into one output row per month. Each query pairs actual voucher
    ''' debits with those of the same months one year earlier, and three of the four fee groups also
    ''' get planned amounts. Per-month columns come from the range queries, and every Total column
    ''' comes from the matching year-to-date query.
    ''' </summary>
    Public Function PlanReportfee(ltype As Integer, ByVal Begintime As String, ByVal Overtime As String, ByVal StrAddsql As String, ByRef dt As DataTable, Optional ByRef Eorr As String = "", Optional StrAddsqls As String = "") As Boolean

        ' Only the first four characters are read as the year, so "2023-03" and "202303" both give
        ' "2023". Ranges that cross a year are rejected because every filter below assumes one
        ' calendar year.
        Dim first As String = Left(Begintime, 4)
        Dim two As String = Left(Overtime, 4)
        If Val(first) <> Val(two) Then
            Eorr = "请检查检索条件，范围开始年份需要和范围结束年份相等"
            Return False

        End If
        ' Val followed by CInt reduces each year to plain digits before it is spliced into the SQL
        ' date literals.
        first = CInt(Val(first)).ToString()
        two = CInt(Val(two)).ToString()
        ' The last two characters are read as the month and padded with "00", so "2023-03" gives
        ' "03". This keeps the literals below in yyyy-MM-dd form.
        Dim startTime As String = CInt(Val(Right(Begintime, 2))).ToString("00")
        Dim endTime As String = CInt(Val(Right(Overtime, 2))).ToString("00")

        If Val(startTime) > Val(endTime) Then
            Eorr = "请检查检索条件，开始月份不能小于结束月份"
            Return False
        End If
        ' This is an inclusive month count and fixes how many rows the output has: 03 to 06 gives
        ' 6 - 3 + 1 = 4.
        Dim months As Integer = Val(endTime) - Val(startTime) + 1

        ' SrtEnd and Year together name the first day after the range, which every filter uses as
        ' an exclusive upper bound. End month 06 gives "07", 08 gives "09", 09 gives "10", and 10
        ' or 11 give "11" or "12" without padding.
        Dim SrtEnd As String = "" '月度区间
        Dim Year As String = "" '年份区间
        Year = two
        If Val(endTime) < 9 Then
            SrtEnd = "0" & Val(endTime) + 1 & ""
        ElseIf Val(endTime) = 9 Then
            SrtEnd = "10"
        ElseIf Val(endTime) < 12 Then
            SrtEnd = "" & Val(endTime) + 1 & ""
        Else
            ' December rolls over to January of the next year, so an end month of 12 in 2023 gives
            ' an upper bound of 2024-01-01.
            SrtEnd = "01"
            Year = "" & Val(two) + 1 & ""
        End If

        ' This is the current-year range window: for 2023 and months 03 to 06 it is voucherdate >=
        ' '2023-03-01' and < '2023-07-01'. StrAddsqls is appended verbatim to this and every other
        ' filter, so any extra condition reaches all eight queries.
        Dim DataTime As String = " and finvoucher.voucherdate>='" & first & "-" & startTime & "-01 00:00:00.000' and finvoucher.voucherdate<'" & Year & "-" & SrtEnd & "-01 00:00:00.000'" & StrAddsqls
        ' This is the same window one year back. first and Year are strings, and subtracting 1
        ' makes VB convert them to numbers, giving '2022-03-01' to '2022-07-01'. For end month 12
        ' the upper bound becomes '2023-01-01'.
        Dim Shtime As String = " and finvoucher.voucherdate>='" & first - 1 & "-" & startTime & "-01 00:00:00.000' and finvoucher.voucherdate<'" & Year - 1 & "-" & SrtEnd & "-01 00:00:00.000'" & StrAddsqls

        ' This is the year-to-date window, from 1 January up to the same exclusive bound, for
        ' example '2023-01-01' to '2023-07-01'. It feeds the Total columns.
        Dim EndDataTime As String = " and finvoucher.voucherdate>='" & first & "-01-01 00:00:00.000' and finvoucher.voucherdate<'" & Year & "-" & SrtEnd & "-01 00:00:00.000'" & StrAddsqls
        Dim EndShtime As String = " and finvoucher.voucherdate>='" & first - 1 & "-01-01 00:00:00.000' and finvoucher.voucherdate<'" & Year - 1 & "-" & SrtEnd & "-01 00:00:00.000'" & StrAddsqls
        ' The plan filter always starts at month 1 and stops at the end month, whatever the start
        ' month is. In the range queries, plan rows still count only for months that appear in
        ' subquery a.
        Dim StrPlan As String = " and FeePlanYear='" & first & "' and FeePlanMonth>='1' and  FeePlanMonth<='" & Val(endTime) & "'" & StrAddsqls

        Dim strs As String = ""


        ' Every query below has this shape. Subquery a sums VouDebitFee per year and month for the
        ' current window, b sums the prior-year window, and Plans sums FeePlanAmount per plan year
        ' and month. isnull turns missing b or Plans values into 0 in m1, m2 and m3, while the raw
        ' moneys columns keep nulls. This group covers codes starting 5501 or 5502, except the
        ' four codes that get their own queries.
        strs = "   select *,isnull(moneys,0) m1,isnull(moneyss,0) m2,isnull(moneysss,0) m3 from (select year(finvoucher.voucherdate) d1,month(finvoucher.voucherdate) d2,SUM( VouDebitFee) moneys "
        strs = strs & vbCrLf & " from  FinVoucherFee  inner join FinVoucher on FinVoucherFee.VoucherID=FinVoucher.VoucherID left join MTSection on FinVoucherFee.VouSessionNo=MTSection.SectionNo "
        strs = strs & vbCrLf & " left join MTProfitCenter on MTSection.ProfitCenterNo=MTProfitCenter.ProfitCenterNo where   FinFeeTypeNo <>'55020102' "
        strs = strs & vbCrLf & " and FinFeeTypeNo <>'550221' and FinFeeTypeNo <>'550222' and FinFeeTypeNo <>'550299' and (left(FinFeeTypeNo,4)='5501' or left(FinFeeTypeNo,4)='5502')  "
        strs = strs & vbCrLf & DataTime
        strs = strs & vbCrLf & " group by year(finvoucher.voucherdate) ,month(finvoucher.voucherdate))a "
        strs = strs & vbCrLf & " left join (select year(finvoucher.voucherdate) d1,month(finvoucher.voucherdate) d2,"
        strs = strs & vbCrLf & " SUM( VouDebitFee) moneyss from FinVoucherFee  inner join FinVoucher on FinVoucherFee.VoucherID=FinVoucher.VoucherID left join MTSection on FinVoucherFee.VouSessionNo=MTSection.SectionNo "
        strs = strs & vbCrLf & " left join MTProfitCenter on MTSection.ProfitCenterNo=MTProfitCenter.ProfitCenterNo where   FinFeeTypeNo <>'55020102' and FinFeeTypeNo <>'550221' and FinFeeTypeNo <>'550222' and FinFeeTypeNo <>'550299' "
        strs = strs & vbCrLf & " and (left(FinFeeTypeNo,4)='5501' or left(FinFeeTypeNo,4)='5502') "
        strs = strs & vbCrLf & Shtime
        strs = strs & vbCrLf & " group by year(finvoucher.voucherdate) ,month(finvoucher.voucherdate))b "
        ' b.d1+1 lines each prior-year month up with the same current-year month, so 2022/3 joins
        ' 2023/3. Because a drives both left joins, a month with no current-year vouchers yields
        ' no row even when prior-year or plan amounts exist.
        strs = strs & vbCrLf & " on a.d1=b.d1+1 and a.d2=b.d2 "
        strs = strs & vbCrLf & " left join (select FeePlanYear d1,FeePlanMonth d2,SUM(FeePlanAmount) moneysss from FinFeePlan "
        strs = strs & vbCrLf & "left join MTSection on FinFeePlan.SessionNo=MTSection.SectionNo left join MTProfitCenter on MTSection.ProfitCenterNo=MTProfitCenter.ProfitCenterNo"
        strs = strs & vbCrLf & "  where FeeFinItemNo <>'55020102' and FeeFinItemNo <>'550221' and FeeFinItemNo <>'550222' and FeeFinItemNo <>'550299' and (left(FeeFinItemNo,4)='5501' or left(FeeFinItemNo,4)='5502')  "
        strs = strs & vbCrLf & StrPlan
        strs = strs & vbCrLf & " group by FeePlanYear,FeePlanMonth)Plans on  a.d1=Plans.d1 and a.d2=Plans.d2 "
        ' dat2 has at most one row per month in the range and feeds FeeTaxMoney, PlanFeeTaxMoney
        ' and onFeeTaxMoney.
        Dim dat2 As DataTable = G_objService.DB_ExecSelectSQLTable(strs, False)


        Dim str2 As String = ""
        ' This is the same query over the year-to-date windows. Every row of dat9 is added into
        ' the TotalFeeTaxMoney columns.
        str2 = vbCrLf & "   select *,isnull(moneys,0) m1,isnull(moneyss,0) m2,isnull(moneysss,0) m3 from (select year(finvoucher.voucherdate) d1,month(finvoucher.voucherdate) d2,SUM( VouDebitFee) moneys "
        str2 = str2 & vbCrLf & " from  FinVoucherFee  inner join FinVoucher on FinVoucherFee.VoucherID=FinVoucher.VoucherID left join MTSection on FinVoucherFee.VouSessionNo=MTSection.SectionNo left join MTProfitCenter on MTSection.ProfitCenterNo=MTProfitCenter.ProfitCenterNo where   FinFeeTypeNo <>'55020102' "
        str2 = str2 & vbCrLf & " and FinFeeTypeNo <>'550221' and FinFeeTypeNo <>'550222' and FinFeeTypeNo <>'550299' and (left(FinFeeTypeNo,4)='5501' or left(FinFeeTypeNo,4)='5502')  "
        str2 = str2 & vbCrLf & EndDataTime
        str2 = str2 & vbCrLf & " group by  year(finvoucher.voucherdate) ,month(finvoucher.voucherdate))a "
        str2 = str2 & vbCrLf & " left join (select year(finvoucher.voucherdate) d1,month(finvoucher.voucherdate) d2,"
        str2 = str2 & vbCrLf & " SUM( VouDebitFee) moneyss from  FinVoucherFee  inner join FinVoucher on FinVoucherFee.VoucherID=FinVoucher.VoucherID left join MTSection on FinVoucherFee.VouSessionNo=MTSection.SectionNo left join MTProfitCenter on MTSection.ProfitCenterNo=MTProfitCenter.ProfitCenterNo where   FinFeeTypeNo <>'55020102' and FinFeeTypeNo <>'550221' and FinFeeTypeNo <>'550222' and FinFeeTypeNo <>'550299' "
        str2 = str2 & vbCrLf & " and (left(FinFeeTypeNo,4)='5501' or left(FinFeeTypeNo,4)='5502') "
        str2 = str2 & vbCrLf & EndShtime
        str2 = str2 & vbCrLf & " group by year(finvoucher.voucherdate) ,month(finvoucher.voucherdate))b "
        str2 = str2 & vbCrLf & " on  a.d1=b.d1+1 and a.d2=b.d2 "
        str2 = str2 & vbCrLf & " left join (select FeePlanYear d1,FeePlanMonth d2,SUM(FeePlanAmount) moneysss from FinFeePlan "
        str2 = str2 & vbCrLf & "left join MTSection on FinFeePlan.SessionNo=MTSection.SectionNo left join MTProfitCenter on MTSection.ProfitCenterNo=MTProfitCenter.ProfitCenterNo"
        str2 = str2 & vbCrLf & "  where FeeFinItemNo <>'55020102' and FeeFinItemNo <>'550221' and FeeFinItemNo <>'550222' and FeeFinItemNo <>'550299' and (left(FeeFinItemNo,4)='5501' or left(FeeFinItemNo,4)='5502')  "
        str2 = str2 & vbCrLf & StrPlan
        str2 = str2 & vbCrLf & " group by FeePlanYear,FeePlanMonth)Plans on  a.d1=Plans.d1 and a.d2=Plans.d2"
        Dim dat9 As DataTable = G_objService.DB_ExecSelectSQLTable(str2, False)

        ' This query covers code 550221 alone over the range window, giving dat3 for the
        ' Management columns. Plans also groups by FeeFinItemNo here, but the single-code filter
        ' still leaves one row per month.
        strs = "  select *,isnull(moneys,0) m1,isnull(moneyss,0) m2,isnull(moneysss,0) m3 from (select year(finvoucher.voucherdate) d1,month(finvoucher.voucherdate) d2,  SUM( VouDebitFee) moneys "
        strs = strs & vbCrLf & " from  FinVoucherFee  inner join FinVoucher on FinVoucherFee.VoucherID=FinVoucher.VoucherID left join MTSection on FinVoucherFee.VouSessionNo=MTSection.SectionNo "
        strs = strs & vbCrLf & " left join MTProfitCenter on MTSection.ProfitCenterNo=MTProfitCenter.ProfitCenterNo where  FinFeeTypeNo ='550221' "
        strs = strs & vbCrLf & DataTime
        strs = strs & vbCrLf & " group by year(finvoucher.voucherdate) ,month(finvoucher.voucherdate)  )a "
        strs = strs & vbCrLf & " left join (select year(finvoucher.voucherdate) d1,month(finvoucher.voucherdate) d2,  SUM( VouDebitFee) moneyss "
        strs = strs & vbCrLf & " from  FinVoucherFee  inner join FinVoucher on FinVoucherFee.VoucherID=FinVoucher.VoucherID left join MTSection on FinVoucherFee.VouSessionNo=MTSection.SectionNo left join MTProfitCenter on MTSection.ProfitCenterNo=MTProfitCenter.ProfitCenterNo where  FinFeeTypeNo ='550221' "
        strs = strs & vbCrLf & Shtime
        strs = strs & vbCrLf & " group by year(finvoucher.voucherdate) ,month(finvoucher.voucherdate)  )b "
        strs = strs & vbCrLf & " on a.d1=b.d1+1 and a.d2=b.d2 "
        strs = strs & vbCrLf & " left join (select FeePlanYear d1,FeeFinItemNo,FeePlanMonth d2,SUM(FeePlanAmount) moneysss from FinFeePlan "
        strs = strs & vbCrLf & " left join MTSection on FinFeePlan.SessionNo=MTSection.SectionNo left join MTProfitCenter on MTSection.ProfitCenterNo=MTProfitCenter.ProfitCenterNo  "
        strs = strs & vbCrLf & "  where  FeeFinItemNo ='550221' "
        strs = strs & vbCrLf & StrPlan
        strs = strs & vbCrLf & " group by FeePlanYear,FeePlanMonth,FeeFinItemNo)Plans on a.d1=Plans.d1 and a.d2=Plans.d2  "
        Dim dat3 As DataTable = G_objService.DB_ExecSelectSQLTable(strs, False)

        ' This is the year-to-date version for 550221, giving dat8 for the TotalManagement
        ' columns.
        str2 = "  select *,isnull(moneys,0) m1,isnull(moneyss,0) m2,isnull(moneysss,0) m3 from (select year(finvoucher.voucherdate) d1,month(finvoucher.voucherdate) d2,  SUM( VouDebitFee) moneys "
        str2 = str2 & vbCrLf & " from  FinVoucherFee  inner join FinVoucher on FinVoucherFee.VoucherID=FinVoucher.VoucherID left join MTSection on FinVoucherFee.VouSessionNo=MTSection.SectionNo "
        str2 = str2 & vbCrLf & "left join MTProfitCenter on MTSection.ProfitCenterNo=MTProfitCenter.ProfitCenterNo where  FinFeeTypeNo ='550221' "
        str2 = str2 & vbCrLf & EndDataTime
        str2 = str2 & vbCrLf & " group by year(finvoucher.voucherdate) ,month(finvoucher.voucherdate)  )a "
        str2 = str2 & vbCrLf & " left join (select  year(finvoucher.voucherdate) d1,month(finvoucher.voucherdate) d2, SUM( VouDebitFee) moneyss "
        str2 = str2 & vbCrLf & " from  FinVoucherFee  inner join FinVoucher on FinVoucherFee.VoucherID=FinVoucher.VoucherID left join MTSection on FinVoucherFee.VouSessionNo=MTSection.SectionNo "
        str2 = str2 & vbCrLf & " left join MTProfitCenter on MTSection.ProfitCenterNo=MTProfitCenter.ProfitCenterNo where  FinFeeTypeNo ='550221' "
        str2 = str2 & vbCrLf & EndShtime
        str2 = str2 & vbCrLf & " group by year(finvoucher.voucherdate) ,month(finvoucher.voucherdate)  )b "
        str2 = str2 & vbCrLf & " on a.d1=b.d1+1 and a.d2=b.d2 "
        str2 = str2 & vbCrLf & " left join (select FeePlanYear d1,FeeFinItemNo,FeePlanMonth d2,SUM(FeePlanAmount) moneysss from FinFeePlan "
        str2 = str2 & vbCrLf & " left join MTSection on FinFeePlan.SessionNo=MTSection.SectionNo left join MTProfitCenter on MTSection.ProfitCenterNo=MTProfitCenter.ProfitCenterNo  "
        str2 = str2 & vbCrLf & "  where  FeeFinItemNo ='550221' "
        str2 = str2 & vbCrLf & StrPlan
        str2 = str2 & vbCrLf & " group by FeePlanYear,FeePlanMonth,FeeFinItemNo)Plans on  a.d1=Plans.d1 and a.d2=Plans.d2 "
        Dim dat8 As DataTable = G_objService.DB_ExecSelectSQLTable(str2, False)

        ' This query covers code 550222 over the range window, giving dat4 for the Operation
        ' columns.
        strs = "  select *,isnull(moneys,0) m1,isnull(moneyss,0) m2,isnull(moneysss,0) m3 from (select year(finvoucher.voucherdate) d1,month(finvoucher.voucherdate) d2,  SUM( VouDebitFee) moneys "
        strs = strs & vbCrLf & " from  FinVoucherFee  inner join FinVoucher on FinVoucherFee.VoucherID=FinVoucher.VoucherID left join MTSection on FinVoucherFee.VouSessionNo=MTSection.SectionNo "
        strs = strs & vbCrLf & "  left join MTProfitCenter on MTSection.ProfitCenterNo=MTProfitCenter.ProfitCenterNo where  FinFeeTypeNo ='550222' "
        strs = strs & vbCrLf & DataTime
        strs = strs & vbCrLf & " group by year(finvoucher.voucherdate) ,month(finvoucher.voucherdate)  )a "
        strs = strs & vbCrLf & " left join (select year(finvoucher.voucherdate) d1,month(finvoucher.voucherdate) d2,  SUM( VouDebitFee) moneyss "
        strs = strs & vbCrLf & " from  FinVoucherFee  inner join FinVoucher on FinVoucherFee.VoucherID=FinVoucher.VoucherID "
        strs = strs & vbCrLf & " left join MTSection on FinVoucherFee.VouSessionNo=MTSection.SectionNo left join MTProfitCenter on MTSection.ProfitCenterNo=MTProfitCenter.ProfitCenterNo "
        strs = strs & vbCrLf & " where  FinFeeTypeNo ='550222' "
        strs = strs & vbCrLf & Shtime
        strs = strs & vbCrLf & " group by year(finvoucher.voucherdate) ,month(finvoucher.voucherdate)  )b "
        strs = strs & vbCrLf & " on  a.d1=b.d1+1 and a.d2=b.d2 "
        strs = strs & vbCrLf & " left join (select FeePlanYear d1,FeeFinItemNo,FeePlanMonth d2,SUM(FeePlanAmount) moneysss from FinFeePlan "
        strs = strs & vbCrLf & " left join MTSection on FinFeePlan.SessionNo=MTSection.SectionNo left join MTProfitCenter on MTSection.ProfitCenterNo=MTProfitCenter.ProfitCenterNo  "
        strs = strs & vbCrLf & " where  FeeFinItemNo ='550222' "
        strs = strs & vbCrLf & StrPlan
        strs = strs & vbCrLf & " group by FeePlanYear,FeePlanMonth,FeeFinItemNo)Plans on  a.d1=Plans.d1 and a.d2=Plans.d2  "
        Dim dat4 As DataTable = G_objService.DB_ExecSelectSQLTable(strs, False)

        ' This is the year-to-date version for 550222, giving dat10 for the TotalOperation
        ' columns.
        str2 = vbCrLf & "  select *,isnull(moneys,0) m1,isnull(moneyss,0) m2,isnull(moneysss,0) m3 from (select  year(finvoucher.voucherdate) d1,month(finvoucher.voucherdate) d2, SUM( VouDebitFee) moneys "
        str2 = str2 & vbCrLf & " from  FinVoucherFee  inner join FinVoucher on FinVoucherFee.VoucherID=FinVoucher.VoucherID left join MTSection on FinVoucherFee.VouSessionNo=MTSection.SectionNo "
        str2 = str2 & vbCrLf & " left join MTProfitCenter on MTSection.ProfitCenterNo=MTProfitCenter.ProfitCenterNo where  FinFeeTypeNo ='550222' "
        str2 = str2 & vbCrLf & EndDataTime
        str2 = str2 & vbCrLf & " group by year(finvoucher.voucherdate) ,month(finvoucher.voucherdate)  )a "
        str2 = str2 & vbCrLf & " left join (select   year(finvoucher.voucherdate) d1,month(finvoucher.voucherdate) d2,SUM( VouDebitFee) moneyss "
        str2 = str2 & vbCrLf & " from  FinVoucherFee  inner join FinVoucher on FinVoucherFee.VoucherID=FinVoucher.VoucherID left join MTSection on FinVoucherFee.VouSessionNo=MTSection.SectionNo "
        str2 = str2 & vbCrLf & " left join MTProfitCenter on MTSection.ProfitCenterNo=MTProfitCenter.ProfitCenterNo where  FinFeeTypeNo ='550222' "
        str2 = str2 & vbCrLf & EndShtime
        str2 = str2 & vbCrLf & " group by year(finvoucher.voucherdate) ,month(finvoucher.voucherdate)  )b "
        str2 = str2 & vbCrLf & " on  a.d1=b.d1+1 and a.d2=b.d2 "
        str2 = str2 & vbCrLf & " left join (select FeePlanYear d1,FeeFinItemNo,FeePlanMonth d2,SUM(FeePlanAmount) moneysss from FinFeePlan "
        str2 = str2 & vbCrLf & " left join MTSection on FinFeePlan.SessionNo=MTSection.SectionNo left join MTProfitCenter on MTSection.ProfitCenterNo=MTProfitCenter.ProfitCenterNo "
        str2 = str2 & vbCrLf & "   where   FeeFinItemNo ='550222'  "
        str2 = str2 & vbCrLf & StrPlan
        str2 = str2 & vbCrLf & " group by FeePlanYear,FeePlanMonth,FeeFinItemNo)Plans on  a.d1=Plans.d1 and a.d2=Plans.d2  "
        Dim dat10 As DataTable = G_objService.DB_ExecSelectSQLTable(str2, False)


        ' This query covers code 55020102 with no Plans join, so its rows carry only m1 and m2.
        ' That is why the Bonus columns have no plan figure.
        str2 = vbCrLf & "  select *,isnull(moneys,0) m1,isnull(moneyss,0) m2  from (select year(finvoucher.voucherdate) d1,month(finvoucher.voucherdate) d2,  SUM( VouDebitFee) moneys "
        str2 = str2 & vbCrLf & " from  FinVoucherFee  inner join FinVoucher on FinVoucherFee.VoucherID=FinVoucher.VoucherID left join MTSection on FinVoucherFee.VouSessionNo=MTSection.SectionNo "
        str2 = str2 & vbCrLf & " left join MTProfitCenter on MTSection.ProfitCenterNo=MTProfitCenter.ProfitCenterNo where  FinFeeTypeNo ='55020102' "
        str2 = str2 & vbCrLf & DataTime
        str2 = str2 & vbCrLf & " group by year(finvoucher.voucherdate) ,month(finvoucher.voucherdate)  )a "
        str2 = str2 & vbCrLf & " left join (select year(finvoucher.voucherdate) d1,month(finvoucher.voucherdate) d2,  SUM( VouDebitFee) moneyss "
        str2 = str2 & vbCrLf & " from  FinVoucherFee  inner join FinVoucher on FinVoucherFee.VoucherID=FinVoucher.VoucherID left join MTSection on FinVoucherFee.VouSessionNo=MTSection.SectionNo "
        str2 = str2 & vbCrLf & " left join MTProfitCenter on MTSection.ProfitCenterNo=MTProfitCenter.ProfitCenterNo where  FinFeeTypeNo ='55020102' "
        str2 = str2 & vbCrLf & Shtime
        str2 = str2 & vbCrLf & " group by year(finvoucher.voucherdate) ,month(finvoucher.voucherdate)  )b "
        str2 = str2 & vbCrLf & " on  a.d1=b.d1+1 and a.d2=b.d2 "
        Dim dat5 As DataTable = G_objService.DB_ExecSelectSQLTable(str2, False)


        ' This is the year-to-date version for 55020102, giving dat6 for the TotalBonus columns.
        strs = vbCrLf & "  select *,isnull(moneys,0) m1,isnull(moneyss,0) m2 from (select  year(finvoucher.voucherdate) d1,month(finvoucher.voucherdate) d2, SUM( VouDebitFee) moneys "
        strs = strs & vbCrLf & " from FinVoucherFee  inner join FinVoucher on FinVoucherFee.VoucherID=FinVoucher.VoucherID left join MTSection on FinVoucherFee.VouSessionNo=MTSection.SectionNo left join MTProfitCenter on MTSection.ProfitCenterNo=MTProfitCenter.ProfitCenterNo where  FinFeeTypeNo ='55020102' "
        strs = strs & vbCrLf & EndDataTime
        strs = strs & vbCrLf & " group by year(finvoucher.voucherdate) ,month(finvoucher.voucherdate)  )a "
        strs = strs & vbCrLf & " left join (select   year(finvoucher.voucherdate) d1,month(finvoucher.voucherdate) d2,isnull(SUM( VouDebitFee),0) moneyss "
        strs = strs & vbCrLf & " from  FinVoucherFee  inner join FinVoucher on FinVoucherFee.VoucherID=FinVoucher.VoucherID left join MTSection on FinVoucherFee.VouSessionNo=MTSection.SectionNo left join MTProfitCenter on MTSection.ProfitCenterNo=MTProfitCenter.ProfitCenterNo where  FinFeeTypeNo ='55020102' "
        strs = strs & vbCrLf & EndShtime
        strs = strs & vbCrLf & " group by year(finvoucher.voucherdate) ,month(finvoucher.voucherdate)  )b "
        strs = strs & vbCrLf & " on  a.d1=b.d1+1 and a.d2=b.d2 "
        Dim dat6 As DataTable = G_objService.DB_ExecSelectSQLTable(strs, False)


        ' The columns are added without a type, so they hold strings. Each += below relies on VB
        ' late binding to read the stored text back as a number before adding.
        Dim dtU As New DataTable
        dtU.Columns.Add("Year") '期间:年份

        dtU.Columns.Add("Month") '期间:月份

        dtU.Columns.Add("FeeTaxMoney")


        dtU.Columns.Add("PlanFeeTaxMoney")


        dtU.Columns.Add("onFeeTaxMoney")


        dtU.Columns.Add("TotalFeeTaxMoney")


        dtU.Columns.Add("TotalPlanFeeTaxMoney")


        dtU.Columns.Add("onTotalFeeTaxMoney")

        dtU.Columns.Add("ManagementMoney")

        dtU.Columns.Add("PlanManagementMoney")

        dtU.Columns.Add("onManagementMoney")

        dtU.Columns.Add("TotalManagementMoney")

        dtU.Columns.Add("TotalPlanManagementMoney")

        dtU.Columns.Add("onTotalManagementMoney")

        dtU.Columns.Add("OperationMoney")

        dtU.Columns.Add("PlanOperationMoney")

        dtU.Columns.Add("onOperationMoney")

        dtU.Columns.Add("TotalOperationMoney")

        dtU.Columns.Add("TotalPlanOperationMoney")

        dtU.Columns.Add("onTotalOperationMoney")
        dtU.Columns.Add("BonusMoney")
        dtU.Columns.Add("onBonusMoney")


        dtU.Columns.Add("TotalBonusMoney")
        dtU.Columns.Add("onTotalBonusMoney")


        ' There is one output row per month in the range, for example months 3, 4, 5 and 6 for 03
        ' to 06. Each row is filled by four blocks that follow the same pattern.
        For i = 0 To months - 1

            Dim dataRow As DataRow = dtU.NewRow

            ' Year holds the normalized year string. Month holds startTime + i as a number, which
            ' is also the value matched against d2 below.
            dataRow("Year") = first
            dataRow("Month") = Val(startTime) + i
            dataRow("FeeTaxMoney") = 0
            dataRow("PlanFeeTaxMoney") = 0
            dataRow("onFeeTaxMoney") = 0

            ' Rows are matched on year and month. The queries group by both, so at most one row
            ' matches; if several did, ForEach would leave the last one's values.
            Dim rows11 = From nm In dat2 Where nm!D1 = first And (nm!D2 = Val(startTime) + i)

            If rows11.Count > 0 Then

                rows11.ToList().ForEach(Sub(MyRow)

                                            ' m1 is the current-year amount, m3 the plan amount
                                            ' and m2 the prior-year amount, which goes into the
                                            ' on* columns.
                                            dataRow!FeeTaxMoney = Val(MyRow!m1.ToString())
                                            dataRow!PlanFeeTaxMoney = Val(MyRow!m3.ToString())
                                            dataRow!onFeeTaxMoney = Val(MyRow!m2.ToString())
                                        End Sub)


            Else

                ' A month missing from dat2 shows 0 for actual, plan and prior-year amounts, even
                ' if plan data exist for it, because the query drops months with no current-year
                ' vouchers.
                dataRow!FeeTaxMoney = 0
                dataRow!PlanFeeTaxMoney = 0
                dataRow!onFeeTaxMoney = 0

            End If
            ' The total block does not depend on i. It adds up every row of dat9, so all output
            ' rows carry the same year-to-date figures. If dat9 holds January 100 and February 50,
            ' each row's TotalFeeTaxMoney is 150.
            dataRow!TotalFeeTaxMoney = 0
            dataRow!TotalPlanFeeTaxMoney = 0
            dataRow!onTotalFeeTaxMoney = 0

            For j = 0 To dat9.Rows.Count - 1
                ' The raw columns can be null. A null's ToString is empty, and Val of an empty
                ' string is 0, so such months add nothing.
                dataRow!TotalFeeTaxMoney += Val(dat9.Rows(j)("moneys").ToString())
                dataRow!TotalPlanFeeTaxMoney += Val(dat9.Rows(j)("moneysss").ToString())
                dataRow!onTotalFeeTaxMoney += Val(dat9.Rows(j)("moneyss").ToString())
            Next


            dataRow("ManagementMoney") = 0
            dataRow("PlanManagementMoney") = 0
            dataRow("onManagementMoney") = 0

            ' The Management block repeats the same matching against dat3 for code 550221.
            Dim rows22 = From nm In dat3 Where nm!D1 = first And (nm!D2 = Val(startTime) + i)

            If rows22.Count > 0 Then

                rows22.ToList().ForEach(Sub(MyRow)

                                            dataRow!ManagementMoney = Val(MyRow!m1.ToString())
                                            dataRow!PlanManagementMoney = Val(MyRow!m3.ToString())
                                            dataRow!onManagementMoney = Val(MyRow!m2.ToString())
                                        End Sub)


            Else

                dataRow!ManagementMoney = 0
                dataRow!PlanManagementMoney = 0
                dataRow!onManagementMoney = 0
            End If

            dataRow!TotalManagementMoney = 0
            dataRow!TotalPlanManagementMoney = 0
            dataRow!onTotalManagementMoney = 0

            ' The year-to-date management totals come from dat8 and are identical on every row.
            For j = 0 To dat8.Rows.Count - 1

                dataRow!TotalManagementMoney += Val(dat8.Rows(j)("moneys").ToString())
                dataRow!TotalPlanManagementMoney += Val(dat8.Rows(j)("moneysss").ToString())
                dataRow!onTotalManagementMoney += Val(dat8.Rows(j)("moneyss").ToString())

            Next

            ' The Operation block matches against dat4 for code 550222. There is no zeroing before
            ' it because both branches assign all three columns.
            Dim rows44 = From nm In dat4 Where nm!D1 = first And (nm!D2 = Val(startTime) + i)

            If rows44.Count > 0 Then

                rows44.ToList().ForEach(Sub(MyRow)

                                            dataRow!OperationMoney = Val(MyRow!m1.ToString())
                                            dataRow!PlanOperationMoney = Val(MyRow!m3.ToString())
                                            dataRow!onOperationMoney = Val(MyRow!m2.ToString())
                                        End Sub)

            Else

                dataRow!OperationMoney = 0
                dataRow!PlanOperationMoney = 0
                dataRow!onOperationMoney = 0
            End If


            dataRow!TotalOperationMoney = 0
            dataRow!TotalPlanOperationMoney = 0
            dataRow!onTotalOperationMoney = 0


            ' The year-to-date operation totals come from dat10 and are repeated on each row.
            For j = 0 To dat10.Rows.Count - 1

                dataRow!TotalOperationMoney += Val(dat10.Rows(j)("moneys").ToString())
                dataRow!TotalPlanOperationMoney += Val(dat10.Rows(j)("moneysss").ToString())

                dataRow!onTotalOperationMoney += Val(dat10.Rows(j)("moneyss").ToString())

            Next

            dataRow("BonusMoney") = 0
            dataRow("onBonusMoney") = 0

            ' The Bonus block matches against dat5 and sets only current-year and prior-year
            ' amounts, since that query has no plan figures.
            Dim rows55 = From nm In dat5 Where nm!D1 = first And (nm!D2 = Val(startTime) + i)

            If rows55.Count > 0 Then

                rows55.ToList().ForEach(Sub(MyRow)

                                            dataRow!BonusMoney = Val(MyRow!m1.ToString())
                                            dataRow!onBonusMoney = Val(MyRow!m2.ToString())
                                        End Sub)

            Else

                dataRow!BonusMoney = 0
                dataRow!onBonusMoney = 0

            End If


            dataRow!TotalBonusMoney = 0
            dataRow!onTotalBonusMoney = 0


            ' The bonus totals add up every dat6 row, using moneys for the current year and
            ' moneyss for the prior year.
            For j = 0 To dat6.Rows.Count - 1

                dataRow!TotalBonusMoney += Val(dat6.Rows(j)("moneys").ToString())
                dataRow!onTotalBonusMoney += Val(dat6.Rows(j)("moneyss").ToString())

            Next

            ' The row is added only after all four blocks have filled it.
            dtU.Rows.Add(dataRow)
        Next


        ' dt is assigned only on this path. When validation fails above, the caller's dt is left
        ' as it was.
        dt = dtU

        Return True
    End Function

End Class
