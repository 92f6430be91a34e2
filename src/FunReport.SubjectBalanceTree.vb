' Builds the rows of a subject balance report as an indented tree in a DataTable. The single
' recursive function groups flat source records by an item-number prefix for the current level,
' plus currency and debit/credit flag, and writes one total row per group. It can follow that row
' with rows broken down by voucher dimensions, then recurses into the group's own records for the
' next level. Because each group's subtree is written right after its total row, the table ends up
' in depth-first order, with FinItemName carrying the indentation.
Partial Public Class FunReport

    ''' <summary>
    ''' Returns False only when the result table is Nothing, here or in a nested call; empty input
    ''' or a start level past the end level returns True with no rows added. Elements of dataSource
    ''' are read late-bound, so each must expose FinItemNo, Currency, DebitCreditFlag, the twelve
    ''' amount members and the six voucher-dimension members.
    ''' </summary>
    Private Function _GETReport_BMS_SubjectBalance_Line_Full(dataSource_Result As DataTable, dataSource As Object(), lStartLevel As Integer, lEndLevel As Integer, bIsExpand As Boolean _
                                              , strPrefix As String, bForcedFolding As Boolean) As Boolean
        If dataSource_Result Is Nothing Then
            Return False
        End If
        If dataSource.Length = 0 Then
            Return True
        End If
        If lStartLevel > lEndLevel Then
            Return True
        End If

        ' Length of the item-number prefix that identifies an account at lStartLevel; for example,
        ' with a length of 4, records 100101 and 100102 fall into group 1001.
        Dim strPrefixNo = GET_FinItemNoLen(lStartLevel)

        ' Groups are ordered by prefix, then currency. Because the recursion runs inside this
        ' loop, each group's children follow its total row directly. LastLevel is the length of
        ' the longest full item number in the group and shows how deep its records go.
        For Each acc In From i In dataSource
                        Group By FinItemNo = Left(CStr(i.FinItemNo), strPrefixNo), Currency = CInt(i.Currency), DebitCreditFlag = CInt(i.DebitCreditFlag)
                        Into Group, LastLevel = Max(CInt(i.FinItemNo.Length)), Original_Debit_Begin = Sum(CDbl(i.Original_Debit_Begin)), Original_Debit_Current = Sum(CDbl(i.Original_Debit_Current)), Original_Debit_End = Sum(CDbl(i.Original_Debit_End)), Original_Credit_Begin = Sum(CDbl(i.Original_Credit_Begin)), Original_Credit_Current = Sum(CDbl(i.Original_Credit_Current)), Original_Credit_End = Sum(CDbl(i.Original_Credit_End)), Local_Debit_Begin = Sum(CDbl(i.Local_Debit_Begin)), Local_Debit_Current = Sum(CDbl(i.Local_Debit_Current)), Local_Debit_End = Sum(CDbl(i.Local_Debit_End)), Local_Credit_Begin = Sum(CDbl(i.Local_Credit_Begin)), Local_Credit_Current = Sum(CDbl(i.Local_Credit_Current)), Local_Credit_End = Sum(CDbl(i.Local_Credit_End))
                        Order By FinItemNo, Currency
            ' Re-groups the same records by the six voucher dimensions, so each detail row shows
            ' the sums for one combination. The query only runs if detail rows are written.
            Dim step2 = From i_step In acc.Group
                        Group By VouDepartment = CStr(i_step.VouDepartment), VouSession = CStr(i_step.VouSession), VouUser = CStr(i_step.VouUser), VouCostObject = CStr(i_step.VouCostObject), VouObject = CStr(i_step.VouObject), VouProject = CInt(i_step.VouProject)
                        Into Original_Debit_Begin = Sum(CDbl(i_step.Original_Debit_Begin)), Original_Debit_Current = Sum(CDbl(i_step.Original_Debit_Current)), Original_Debit_End = Sum(CDbl(i_step.Original_Debit_End)), Original_Credit_Begin = Sum(CDbl(i_step.Original_Credit_Begin)), Original_Credit_Current = Sum(CDbl(i_step.Original_Credit_Current)), Original_Credit_End = Sum(CDbl(i_step.Original_Credit_End)), Local_Debit_Begin = Sum(CDbl(i_step.Local_Debit_Begin)), Local_Debit_Current = Sum(CDbl(i_step.Local_Debit_Current)), Local_Debit_End = Sum(CDbl(i_step.Local_Debit_End)), Local_Credit_Begin = Sum(CDbl(i_step.Local_Credit_Begin)), Local_Credit_Current = Sum(CDbl(i_step.Local_Credit_Current)), Local_Credit_End = Sum(CDbl(i_step.Local_Credit_End))

            Dim drc = dataSource_Result.NewRow
            ' The row is added before its columns are filled, so its position follows the order of
            ' this loop.
            dataSource_Result.Rows.Add(drc)
            drc("FinItemNo") = acc.FinItemNo
            drc("Currency") = acc.Currency
            ' FinItemName receives only the indentation prefix here, not a name.
            drc("FinItemName") = strPrefix
            drc("DebitCreditFlag") = acc.DebitCreditFlag

            drc("Original_Debit_Begin") = acc.Original_Debit_Begin
            drc("Original_Debit_Current") = acc.Original_Debit_Current

            drc("Original_Debit_End") = acc.Original_Debit_End
            drc("Original_Credit_Begin") = acc.Original_Credit_Begin
            drc("Original_Credit_Current") = acc.Original_Credit_Current
            drc("Original_Credit_End") = acc.Original_Credit_End

            drc("Local_Debit_Begin") = acc.Local_Debit_Begin
            drc("Local_Debit_Current") = acc.Local_Debit_Current
            drc("Local_Debit_End") = acc.Local_Debit_End
            drc("Local_Credit_Begin") = acc.Local_Credit_Begin
            drc("Local_Credit_Current") = acc.Local_Credit_Current
            drc("Local_Credit_End") = acc.Local_Credit_End

            ' Clamps the end level so that start ≤ lInnerEndLevel ≤ both lEndLevel and the group's
            ' deepest level. Example: start 1, end 3 and deepest record at level 2 give 2, so this
            ' branch stops at level 2.
            Dim lSourceEndLevel = GET_FinItemLevel(acc.LastLevel)
            If lSourceEndLevel < lStartLevel Then
                lSourceEndLevel = lStartLevel
            End If
            Dim lInnerEndLevel = lEndLevel
            If lInnerEndLevel > lSourceEndLevel Then
                lInnerEndLevel = lSourceEndLevel
            End If
            ' With expansion on, detail rows appear at every level; otherwise they appear only at
            ' the last level written for this group. bForcedFolding suppresses them entirely.
            If (bIsExpand = True OrElse lStartLevel = lInnerEndLevel) AndAlso bForcedFolding = False Then
                For Each accDetail In step2

                    Dim drcdetail = dataSource_Result.NewRow
                    dataSource_Result.Rows.Add(drcdetail)
                    drcdetail("FinItemNo") = acc.FinItemNo
                    drcdetail("Currency") = acc.Currency
                    drcdetail("FinItemName") = strPrefix
                    ' -1 marks detail rows at the group's true leaf level, where neither the
                    ' requested end nor the data goes deeper; other detail rows keep the group's
                    ' flag.
                    If lStartLevel = lInnerEndLevel AndAlso lInnerEndLevel = lSourceEndLevel Then
                        drcdetail("DebitCreditFlag") = -1
                    Else
                        drcdetail("DebitCreditFlag") = acc.DebitCreditFlag
                    End If


                    drcdetail("Original_Debit_Begin") = accDetail.Original_Debit_Begin
                    drcdetail("Original_Debit_Current") = accDetail.Original_Debit_Current
                    drcdetail("Original_Debit_End") = accDetail.Original_Debit_End
                    drcdetail("Original_Credit_Begin") = accDetail.Original_Credit_Begin
                    drcdetail("Original_Credit_Current") = accDetail.Original_Credit_Current
                    drcdetail("Original_Credit_End") = accDetail.Original_Credit_End

                    drcdetail("Local_Debit_Begin") = accDetail.Local_Debit_Begin
                    drcdetail("Local_Debit_Current") = accDetail.Local_Debit_Current
                    drcdetail("Local_Debit_End") = accDetail.Local_Debit_End
                    drcdetail("Local_Credit_Begin") = accDetail.Local_Credit_Begin
                    drcdetail("Local_Credit_Current") = accDetail.Local_Credit_Current
                    drcdetail("Local_Credit_End") = accDetail.Local_Credit_End

                    drcdetail("VouDepartment") = accDetail.VouDepartment
                    drcdetail("VouSession") = accDetail.VouSession
                    drcdetail("VouUser") = accDetail.VouUser
                    drcdetail("VouCostObject") = accDetail.VouCostObject
                    drcdetail("VouObject") = accDetail.VouObject
                    drcdetail("VouProject") = accDetail.VouProject

                Next
            End If

            ' Recurses only while deeper levels remain and passes just this group's records, so
            ' child sums stay within their parent.
            If lStartLevel <> lInnerEndLevel Then
                Dim strNewPrefix = strPrefix
                ' The first nesting adds a bar and two full-width spaces; each deeper level adds
                ' two more full-width spaces.
                If strNewPrefix = "" Then
                    strNewPrefix += "|　　"
                Else
                    strNewPrefix += "　　"
                End If
                If _GETReport_BMS_SubjectBalance_Line_Full(dataSource_Result, acc.Group.ToArray, lStartLevel + 1, lInnerEndLevel, bIsExpand _
                                                      , strNewPrefix, bForcedFolding) = False Then
                    ' A failed nested call stops the whole build, and rows already added stay in
                    ' the table.
                    Return False
                End If
            End If


        Next
        Return True
    End Function


End Class
