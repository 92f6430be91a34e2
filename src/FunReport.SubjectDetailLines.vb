' Builds ledger-style detail lines for one batch of voucher rows. Each source row is copied into
' the result table in voucher code and date order, with a running balance, and then a month total
' row is appended. The running balance lives in row_Total, which the caller supplies and which is
' read and overwritten on every line. The caller must therefore seed it with the opening balance
' and keep passing the same row for later batches. The movement columns of row_Total also
' accumulate each batch's sums.
Imports Newtonsoft.Json
Imports Fennoza.AWSysBase
Imports Fennoza.AWSysScript

Partial Public Class FunReport

    Private Sub _GETReport_BMS_SubjectDetail_Line_Full(ByVal dataSource_Result As DataTable,
                                                       ByVal row_Total As DataRow,
                                                       ByVal dataSource_Basic As DataRow())
        ' An empty batch adds no detail or total row and leaves row_Total unchanged.
        If dataSource_Basic.Length = 0 Then Exit Sub
        ' Both keys are trimmed values, so VoucherDate orders as text within equal voucher codes.
        ' This order decides which intermediate balance each line shows.
        Dim _rows = From n In dataSource_Basic
                    Order By G_objService.SB_MyTrim(n.Item("VoucherCode")) _
                           , G_objService.SB_MyTrim(n.Item("VoucherDate"))
        For Each row In _rows
            Dim ar = dataSource_Result.NewRow
            ' The row is attached to the table first and its columns are filled afterwards.
            dataSource_Result.Rows.Add(ar)
            ar("FinItemNo") = row("FinItemNo")
            ar("Currency") = row("Currency")
            ar("VouDepartment") = row("VouDepartment")
            ar("VouSession") = row("VouSession")
            ar("VouUser") = row("VouUser")
            ar("VouCostObject") = row("VouCostObject")
            ar("VouObject") = row("VouObject")
            ar("VouProject") = row("VouProject")
            ar("VoucherDate") = row("VoucherDate")
            ar("VoucherCode") = row("VoucherCode")
            ar("VoucherNote") = row("VoucherNote")
            ar("VouExchRate") = row("VouExchRate")
            ar("VouFeeCDType") = row("VouFeeCDType")
            ar("Original_Debit") = row("Original_Debit")
            ar("Original_Credit") = row("Original_Credit")
            ar("Local_Debit") = row("Local_Debit")
            ar("Local_Credit") = row("Local_Credit")
            ' With flag 1, the balance stays on the side chosen by FinItemCDType: 0 for the debit
            ' side, 1 for the credit side. The other side is forced to 0, and a negative result
            ' stays negative. For example, FinItemCDType 0 with debit 100, credit 30 and a prior
            ' debit balance of 50 gives a debit balance of 120 and a credit balance of 0. Any
            ' other FinItemCDType value zeroes both sides.
            If G_objService.SB_MyVal(row("DebitCreditFlag")) = 1 Then
                Dim _FinItemCDType As Double = G_objService.SB_MyVal(row("FinItemCDType"))
                ar("Original_Debit_Balance") = If(_FinItemCDType = 0,
                                                  G_objService.SB_MyVal(row("Original_Debit")) - G_objService.SB_MyVal(row("Original_Credit")) +
                                                  G_objService.SB_MyVal(row_Total("Original_Debit_Balance")) - G_objService.SB_MyVal(row_Total("Original_Credit_Balance")),
                                                  0)
                ar("Original_Credit_Balance") = If(_FinItemCDType = 1,
                                                   G_objService.SB_MyVal(row("Original_Credit")) - G_objService.SB_MyVal(row("Original_Debit")) +
                                                   G_objService.SB_MyVal(row_Total("Original_Credit_Balance")) - G_objService.SB_MyVal(row_Total("Original_Debit_Balance")),
                                                   0)
                ar("Local_Debit_Balance") = If(_FinItemCDType = 0,
                                               G_objService.SB_MyVal(row("Local_Debit")) - G_objService.SB_MyVal(row("Local_Credit")) +
                                               G_objService.SB_MyVal(row_Total("Local_Debit_Balance")) - G_objService.SB_MyVal(row_Total("Local_Credit_Balance")),
                                               0)
                ar("Local_Credit_Balance") = If(_FinItemCDType = 1,
                                                G_objService.SB_MyVal(row("Local_Credit")) - G_objService.SB_MyVal(row("Local_Debit")) +
                                                G_objService.SB_MyVal(row_Total("Local_Credit_Balance")) - G_objService.SB_MyVal(row_Total("Local_Debit_Balance")),
                                                0)
            Else
                ' Otherwise the net balance is split by sign. For example, debit 20, credit 90 and
                ' a prior debit balance of 50 give -20, which becomes a credit balance of 20 and a
                ' debit balance of 0.
                Dim _amt As Double = G_objService.SB_MyVal(row("Original_Debit")) - G_objService.SB_MyVal(row("Original_Credit")) +
                                     G_objService.SB_MyVal(row_Total("Original_Debit_Balance")) - G_objService.SB_MyVal(row_Total("Original_Credit_Balance"))
                ar("Original_Debit_Balance") = If(_amt > 0, _amt, 0)
                ar("Original_Credit_Balance") = If(_amt < 0, Math.Abs(_amt), 0)
                Dim _Locamt As Double = G_objService.SB_MyVal(row("Local_Debit")) - G_objService.SB_MyVal(row("Local_Credit")) +
                                        G_objService.SB_MyVal(row_Total("Local_Debit_Balance")) - G_objService.SB_MyVal(row_Total("Local_Credit_Balance"))
                ar("Local_Debit_Balance") = If(_Locamt > 0, _Locamt, 0)
                ar("Local_Credit_Balance") = If(_Locamt < 0, Math.Abs(_Locamt), 0)
            End If

            ' The line's balances become the prior balance for the next sorted row and, after the
            ' loop, the closing balance.
            row_Total("Original_Debit_Balance") = ar("Original_Debit_Balance")
            row_Total("Original_Credit_Balance") = ar("Original_Credit_Balance")
            row_Total("Local_Debit_Balance") = ar("Local_Debit_Balance")
            row_Total("Local_Credit_Balance") = ar("Local_Credit_Balance")
        Next

        ' The total row is appended after all detail lines of the batch.
        Dim ar_ As DataRow = dataSource_Result.NewRow
        dataSource_Result.Rows.Add(ar_)
        Try
            ' The month comes from the first row of the unsorted input. If its VoucherDate cannot
            ' be converted to a date, the label falls back to the text without a month number.
            ar_("VoucherDate") = Month(CDate(dataSource_Basic(0)("VoucherDate"))) & "月合计"
        Catch ex As Exception
            ar_("VoucherDate") = "月合计"
        End Try
        ar_("FinItemNo") = row_Total("FinItemNo")
        ar_("Currency") = row_Total("Currency")
        ' These sums cover every row in the batch, whatever its DebitCreditFlag.
        Dim _sum = Aggregate _row1 In dataSource_Basic
                   Into Original_Debit = Sum(G_objService.SB_MyVal(_row1("Original_Debit"))),
                        Original_Credit = Sum(G_objService.SB_MyVal(_row1("Original_Credit"))),
                        Local_Debit = Sum(G_objService.SB_MyVal(_row1("Local_Debit"))),
                        Local_Credit = Sum(G_objService.SB_MyVal(_row1("Local_Credit")))
        ar_("Original_Debit") = _sum.Original_Debit
        ar_("Original_Credit") = _sum.Original_Credit
        ar_("Local_Debit") = _sum.Local_Debit
        ar_("Local_Credit") = _sum.Local_Credit
        ' The total row shows the closing balance left by the last detail line.
        ar_("Original_Debit_Balance") = row_Total("Original_Debit_Balance")
        ar_("Original_Credit_Balance") = row_Total("Original_Credit_Balance")
        ar_("Local_Debit_Balance") = row_Total("Local_Debit_Balance")
        ar_("Local_Credit_Balance") = row_Total("Local_Credit_Balance")


        ' Unlike the balance columns, which are replaced, these movement columns add up across
        ' calls that share the same row_Total.
        row_Total("Original_Debit") = G_objService.SB_MyVal(row_Total("Original_Debit")) + _sum.Original_Debit
        row_Total("Original_Credit") = G_objService.SB_MyVal(row_Total("Original_Credit")) + _sum.Original_Credit
        row_Total("Local_Debit") = G_objService.SB_MyVal(row_Total("Local_Debit")) + _sum.Local_Debit
        row_Total("Local_Credit") = G_objService.SB_MyVal(row_Total("Local_Credit")) + _sum.Local_Credit
    End Sub

End Class
