Partial Public Class FunReport

    ''' <summary>
    ''' 科目余额表: the opening rows (BeginFlag 1) and voucher lines of _GETReport_BMS_DataBasic_SubjectBalance
    ''' as records (Begin, Current, End = Begin + Current, original and local), the level tree of
    ''' _GETReport_BMS_SubjectBalance_Line_Full from lStartLevel to lEndLevel, then the subtotal rows
    ''' by account class (per currency, and in local currency) and the totals, named and formatted by
    ''' _GETReport_BMS_MatchMT_SubjectBalance. Without foreign currency every record counts in local
    ''' currency alone (Currency -1); dimensions not asked for stay blank.
    ''' </summary>
    Private Function _GETReport_BMS_SubjectBalance_Line(ByVal strAttSQL_Before As String, ByVal strAttSQL_Current As String,
                                                        ByVal bIsVouDepartment As Boolean, ByVal bIsVouSession As Boolean, ByVal bIsVouUser As Boolean,
                                                        ByVal bIsVouCostObject As Boolean, ByVal bIsVouObject As Boolean, ByVal bIsVouProject As Boolean,
                                                        ByVal bIsForeignCurrency As Boolean,
                                                        ByVal lStartLevel As Integer, ByVal lEndLevel As Integer, ByVal bIsExpand As Boolean) As DataTable
        ' The empty structure is built first, so every early return below gives the caller a table
        ' with the expected columns and no rows.
        Dim dtResult As DataTable = _GETReport_BMS_ShowDataStructure_SubjectBalance()
        Dim dtBasic As DataTable = _GETReport_BMS_DataBasic_SubjectBalance(strAttSQL_Before, strAttSQL_Current)
        ' When the basic data cannot be read, the method logs the error and returns the empty
        ' structure instead of failing.
        If dtBasic Is Nothing Then
            G_objService.Sys_WriteDebug("_GETReport_BMS_SubjectBalance_Line", "读取科目余额数据异常")
            Return dtResult
        End If

        ' Begin and Current split each row by BeginFlag, and End takes the full amount. An opening
        ' row with Local_Debit 100 gives Begin 100, Current 0, End 100. A voucher row with
        ' Local_Debit 30 gives Begin 0, Current 30, End 30. Summed, End is 130, which equals Begin
        ' plus Current. Currency -1 puts all records in one currency group. A dimension that was
        ' not asked for is "" or 0 in every record, so it cannot tell records apart.
        Dim objs As Object() = (From row As DataRow In dtBasic.Rows
                                Let bBegin = G_objService.SB_MyVal(row("BeginFlag")) = 1
                                Let dOrgDebit = G_objService.SB_MyVal(row("Original_Debit")), dOrgCredit = G_objService.SB_MyVal(row("Original_Credit"))
                                Let dLocalDebit = G_objService.SB_MyVal(row("Local_Debit")), dLocalCredit = G_objService.SB_MyVal(row("Local_Credit"))
                                Select CObj(New With {
                                    .FinItemNo = G_objService.SB_MyTrim(row("FinItemNo")),
                                    .Currency = If(bIsForeignCurrency, CInt(G_objService.SB_MyVal(row("Currency"))), -1),
                                    .DebitCreditFlag = CInt(G_objService.SB_MyVal(row("DebitCreditFlag"))),
                                    .FinItemType = CInt(G_objService.SB_MyVal(row("FinItemType"))),
                                    .Original_Debit_Begin = If(bBegin, dOrgDebit, 0), .Original_Debit_Current = If(bBegin, 0, dOrgDebit), .Original_Debit_End = dOrgDebit,
                                    .Original_Credit_Begin = If(bBegin, dOrgCredit, 0), .Original_Credit_Current = If(bBegin, 0, dOrgCredit), .Original_Credit_End = dOrgCredit,
                                    .Local_Debit_Begin = If(bBegin, dLocalDebit, 0), .Local_Debit_Current = If(bBegin, 0, dLocalDebit), .Local_Debit_End = dLocalDebit,
                                    .Local_Credit_Begin = If(bBegin, dLocalCredit, 0), .Local_Credit_Current = If(bBegin, 0, dLocalCredit), .Local_Credit_End = dLocalCredit,
                                    .VouDepartment = If(bIsVouDepartment, G_objService.SB_MyTrim(row("VouDepartment")), ""),
                                    .VouSession = If(bIsVouSession, G_objService.SB_MyTrim(row("VouSession")), ""),
                                    .VouUser = If(bIsVouUser, G_objService.SB_MyTrim(row("VouUser")), ""),
                                    .VouCostObject = If(bIsVouCostObject, G_objService.SB_MyTrim(row("VouCostObject")), ""),
                                    .VouObject = If(bIsVouObject, G_objService.SB_MyTrim(row("VouObject")), ""),
                                    .VouProject = If(bIsVouProject, CInt(G_objService.SB_MyVal(row("VouProject"))), 0)})).ToArray()
        ' When there are no records, the empty structure is returned, and no tree, subtotal or
        ' total rows are built.
        If objs.Length = 0 Then Return dtResult

        ' Dimension rows only when a dimension is asked for.
        Dim bForcedFolding As Boolean = Not (bIsVouDepartment OrElse bIsVouSession OrElse bIsVouUser OrElse bIsVouCostObject OrElse bIsVouObject OrElse bIsVouProject)
        ' Rows are first collected in a second table with the same structure. They are copied into
        ' dtResult only at the end.
        Dim dtTemp As DataTable = _GETReport_BMS_ShowDataStructure_SubjectBalance()
        ' When the tree build fails, dtResult goes back empty and any rows already added to dtTemp
        ' are dropped.
        If Not _GETReport_BMS_SubjectBalance_Line_Full(dtTemp, objs, lStartLevel, lEndLevel, bIsExpand, "", bForcedFolding) Then Return dtResult

        ' Subtotals by account class: per currency (when foreign), then in local currency; then the totals.
        If bIsForeignCurrency Then
            ' Groups are sorted by account class and then by currency. The class is passed as
            ' lFlag, so it is stored in the DebitCreditFlag column of the marker row.
            For Each sub1 In From o In objs Group By FinItemType = CInt(o.FinItemType), Currency = CInt(o.Currency) Into Group Order By FinItemType, Currency
                AddSubjectBalanceSum(dtTemp, "SubTotal_Currency", sub1.Currency, sub1.FinItemType, sub1.Group, True)
            Next
        End If
        ' These local-currency subtotals are always added. They sum Local amounts across all
        ' currencies of a class and pass Currency -1.
        For Each sub2 In From o In objs Group By FinItemType = CInt(o.FinItemType) Into Group Order By FinItemType
            AddSubjectBalanceSum(dtTemp, "SubTotal_Local", -1, sub2.FinItemType, sub2.Group, False)
        Next
        If bIsForeignCurrency Then
            ' Grand totals for each currency use flag 0 because they span every account class.
            For Each sub3 In From o In objs Group By Currency = CInt(o.Currency) Into Group Order By Currency
                AddSubjectBalanceSum(dtTemp, "Total_Currency", sub3.Currency, 0, sub3.Group, True)
            Next
        End If
        ' The final total covers every record, in local currency only.
        AddSubjectBalanceSum(dtTemp, "Total_Local", -1, 0, objs, False)

        ' This runs after every marker row has been added, so the tree rows and the subtotal and
        ' total rows all reach dtResult together.
        _GETReport_BMS_MatchMT_SubjectBalance(dtResult, dtTemp)
        Return dtResult
    End Function

    ''' <summary>
    ''' A subtotal or total row: the sums of the records, opening and closing netted onto the larger
    ''' side; the original amounts only when bOriginal.
    ''' </summary>
    Private Sub AddSubjectBalanceSum(dtTemp As DataTable, strMarker As String, lCurrency As Integer, lFlag As Integer, records As IEnumerable(Of Object), bOriginal As Boolean)
        ' The row is added to the table before it is filled; values set afterwards still belong to
        ' the added row.
        Dim row As DataRow = dtTemp.NewRow
        dtTemp.Rows.Add(row)
        row("FinItemNo") = strMarker
        row("Currency") = lCurrency
        row("DebitCreditFlag") = lFlag
        ' When bOriginal is False, the Original columns of the marker row are not assigned.
        For Each strSide As String In If(bOriginal, {"Original", "Local"}, {"Local"})
            Dim strPrefix As String = strSide
            For Each strPart As String In {"Begin", "Current", "End"}
                Dim strPartName As String = strPart
                ' The records are anonymous types boxed as Object, so each amount is read by
                ' property name at run time. The composed name, for example "Local_Debit_End",
                ' must match a member built in _GETReport_BMS_SubjectBalance_Line exactly. The
                ' lambdas read the copies strPrefix and strPartName.
                Dim dDebit As Double = records.Sum(Function(o) CDbl(CallByName(o, strPrefix & "_Debit_" & strPartName, CallType.Get)))
                Dim dCredit As Double = records.Sum(Function(o) CDbl(CallByName(o, strPrefix & "_Credit_" & strPartName, CallType.Get)))
                ' Opening and closing balances are netted onto one side, while Current keeps both
                ' sides gross. Debit 500 and credit 200 give debit 300 and credit 0. Debit 100 and
                ' credit 250 give debit 0 and credit 150. Equal sums give 0 on both sides.
                If strPart <> "Current" Then
                    Dim dNet As Double = dDebit - dCredit
                    dDebit = If(dNet > 0, dNet, 0)
                    dCredit = If(dNet < 0, -dNet, 0)
                End If
                row(strSide & "_Debit_" & strPart) = dDebit
                row(strSide & "_Credit_" & strPart) = dCredit
            Next
        Next
    End Sub

End Class
