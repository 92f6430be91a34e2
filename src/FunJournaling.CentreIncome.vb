Imports AWFMSMainBase
Imports AWSysBase
Imports AWFMSMain

Partial Public Class FunJournaling
    Inherits SvcHBill


    Function Getprofit(ByVal strTime As String) As Boolean
       

        Return True
    End Function
    Public Function GetDatatable(ByVal strtime As String, ByVal item As String) As DataTable

        ' The year is the first four characters of strtime and the period the last two, so a
        ' six-character input splits cleanly into both parts.
        Dim year As String = Left(strtime, 4)
        Dim period As String = Right(strtime, 2)

        ' Quotes are doubled so item and year stay inside their SQL literals, and rows match when
        ' the first four characters of CloseFinItem equal item.
        Dim strsql As String = "select   left(CloseFinItem,4),* from FinMonthlyCloseDetail where left(CloseFinItem,4) ='" _
            & Replace(item, "'", "''") & "'  and CloseYear='" & Replace(year, "'", "''") & "' "


        Dim dt As DataTable = G_objService.DB_ExecSelectSQLTable(strsql, False)

        Return dt

    End Function
    ''' <summary>
    ''' Income is credit minus debit on fee types containing 5101 or 5102, and cost is debit minus
    ''' credit on 5401 or 5402, grouped per VouSessionNo. The groups are then added into the ByRef
    ''' totals, and the return value is always 0. strsql is appended after the fixed conditions, so
    ''' it must begin with " and".
    ''' </summary>
    Public Function getpercenter(ByVal strsql As String, ByVal center As String, ByRef income As Decimal, ByRef cost As Decimal) As Decimal
        Dim strprofit As String = "select  VouSessionNo,sum(case when FinFeeTypeNo like '%5101%' then VouCreditFee-VouDebitFee else 0 end) +" _
        & "sum(case when FinFeeTypeNo like '%5102%' then VouCreditFee-VouDebitFee else 0 end) income,"

        strprofit = strprofit + " sum(case when FinFeeTypeNo like '%5401%' then VouDebitFee-VouCreditFee else 0 end)+" _
        & "sum(case when FinFeeTypeNo like '%5402%' then VouDebitFee-VouCreditFee else 0 end ) cost from FinVoucherFee ,FinVoucher   " _
        & "where FinVoucherFee.VoucherID =FinVoucher.VoucherID"

        strprofit = strprofit + "  and VouSessionNo <> '' " + strsql

        strprofit = strprofit + "  group by VouSessionNo"

        Dim dt As DataTable = G_objService.DB_ExecSelectSQLTable(strprofit, False)
        If dt.Rows.Count > 0 Then

            income = 0
            cost = 0
            For Each row As DataRow In dt.Rows
                income += CDec(Format(Val(row.Item("income").ToString), "0.00"))

                cost += CDec(Format(Val(row.Item("cost").ToString), "0.00"))
            Next
        Else
            income = 0
            cost = 0
        End If

        Return 0
    End Function

End Class
