Imports AWFMSMainBase

Partial Public Class FinBalanceStatement : Inherits SvcHBill


    ''' <summary>
    ''' Builds the balance table for the report.
    ''' </summary>
    Public Function _BMS_Blance_report(strAttSQL_Before As String, strAttSQL_Current As String, lcurr As Integer, _
                                          lDepartment As Integer, lSession As Integer, lUser As Integer, _
                                          lCostCenter As Integer, lOjbect As Integer, FinItemProjectType As Integer, _
                                          strSQLmonthly As String, strSQLFinfee As String, lISZReo As Integer, lDetail As Integer, lStartFinItemLevel As Integer) As DataTable
        Dim dt_Balance_Resule As New DataTable
        Dim dt_BalanceBasic As New DataTable
        ' The original-currency source is fetched only when lcurr = 0. Otherwise dt_BalanceBasic
        ' stays an empty table with no columns, and the loops that read it sit behind the same
        ' test.
        If lcurr = 0 Then
            ' Both statement texts passed here are the caller's with strSQLmonthly and
            ' strSQLFinfee appended, as for dt_Balance_Before; the two _N sources below get the
            ' bare strAttSQL_Before and strAttSQL_Current. The passes below read BeginFlag,
            ' FinItemNo, Currency, Original_Debit, Original_Credit, Local_Debit and Local_Credit
            ' from these rows by name, plus a Vou column for each dimension flag of 1.
            dt_BalanceBasic = Me._BMS_THREE_CUR_BalanceBasic(strAttSQL_Before + strSQLmonthly, strAttSQL_Current + strSQLFinfee, _
                                         lDepartment, lSession, lUser, _
                                         lCostCenter, lOjbect, FinItemProjectType)

        End If
        ' This source is always fetched with the caller's dimension flags, whatever lDetail is, so
        ' dt_CurrentT always carries the requested breakdown.
        Dim dt_Balance_Before As New DataTable
        ' From this source only BeginFlag, FinItemNo, Currency, the Local columns and the Vou
        ' columns of the set flags are read; any Original columns it has are ignored, which is why
        ' every _CUR cell of dt_CurrentT is zero.
        dt_Balance_Before = Me._BMS_THREE_BalanceBasic(strAttSQL_Before + strSQLmonthly, strAttSQL_Current + strSQLFinfee, _
                                          lDepartment, lSession, lUser, _
                                          lCostCenter, lOjbect, FinItemProjectType)
        Dim dt_Balance_Before_N As New DataTable

        ' With lDetail = 0 all six dimension flags are passed as zero, here and for
        ' dt_Balance_Current_N. The dimension columns built from these two sources are filled only
        ' when lDetail = 1.
        If lDetail = 0 Then
            ' SameBalanceKey pairs rows of this source over whichever dimension columns the
            ' returned table holds, so the breakdown used for pairing follows the table itself,
            ' not lDetail.
            dt_Balance_Before_N = Me._BMS_TWO_BalanceBasic(strAttSQL_Before, strAttSQL_Current, 0, 0, 0, 0, 0, 0)
        Else
            dt_Balance_Before_N = Me._BMS_TWO_BalanceBasic(strAttSQL_Before, strAttSQL_Current, _
                                          lDepartment, lSession, lUser, _
                                          lCostCenter, lOjbect, FinItemProjectType)

        End If


        Dim dt_Balance_Current_N As New DataTable
        If lDetail = 0 Then
            ' dt_Balance_Current_N feeds dt_BalanceTotal, whose rows are later added into result
            ' rows with the same key instead of being listed a second time.
            dt_Balance_Current_N = Me._BMS_ONE_BalanceBasic(strAttSQL_Before, strAttSQL_Current, 0, 0, 0, 0, 0, 0)
        Else
            dt_Balance_Current_N = Me._BMS_ONE_BalanceBasic(strAttSQL_Before, strAttSQL_Current, _
                                          lDepartment, lSession, lUser, _
                                          lCostCenter, lOjbect, FinItemProjectType)

        End If


        ' Columns added without a type are String columns. Every amount below is stored as text
        ' and read back through Val, and sorting and RowFilter on these columns compare text. The
        ' first four columns must keep this order because subtotal rows are filled by index. The
        ' working tables below are cloned from this schema, so every column has to exist before
        ' the first Clone.
        dt_Balance_Resule.Columns.Add("FinItemLevel")
        ' Every writer stores Val of the source account number here, so a number with leading
        ' zeros such as 01001 is kept as 1001, and the prefix tests and the sort below work on
        ' that form.
        dt_Balance_Resule.Columns.Add("FinItemNo")
        dt_Balance_Resule.Columns.Add("FinItemName")
        ' Holds GetCurr's text for account rows and an empty string for subtotal rows; the
        ' subtotal filters pick rows by comparing this column with a fixed text, so the currency
        ' text decides which rows are summed.
        dt_Balance_Resule.Columns.Add("Currency")

        ' With lcurr = 0 each local-currency (_BEN) column is preceded by its original-currency
        ' (_CUR) twin. With any other value the _CUR columns do not exist, and every write to them
        ' below sits behind the same test.
        If lcurr = 0 Then
            ' With lcurr = 0 the columns after Currency run Initial_Debit_CUR, Initial_Debit_BEN,
            ' Initial_Credit_CUR and so on; with any other value only the six _BEN columns follow.
            ' Positions past the first four therefore differ between the modes, and apart from the
            ' copy loops between tables of this schema, amount columns are addressed by name.
            dt_Balance_Resule.Columns.Add("Initial_Debit_CUR")
        End If
        dt_Balance_Resule.Columns.Add("Initial_Debit_BEN")
        If lcurr = 0 Then
            dt_Balance_Resule.Columns.Add("Initial_Credit_CUR")

        End If
        dt_Balance_Resule.Columns.Add("Initial_Credit_BEN")
        If lcurr = 0 Then
            dt_Balance_Resule.Columns.Add("Current_Debit_CUR")
        End If
        dt_Balance_Resule.Columns.Add("Current_Debit_BEN")
        If lcurr = 0 Then
            dt_Balance_Resule.Columns.Add("Current_Credit_CUR")
        End If
        dt_Balance_Resule.Columns.Add("Current_Credit_BEN")
        If lcurr = 0 Then
            dt_Balance_Resule.Columns.Add("Final_Debit_CUR")
        End If
        dt_Balance_Resule.Columns.Add("Final_Debit_BEN")
        If lcurr = 0 Then
            dt_Balance_Resule.Columns.Add("Final_Credit_CUR")
        End If
        dt_Balance_Resule.Columns.Add("Final_Credit_BEN")

        ' A dimension column exists only when its flag is exactly 1; with 0 or any other value the
        ' column is left out and every write to it is skipped by the same test. Its presence also
        ' decides which columns SameBalanceKey compares when total rows are merged into result
        ' rows.
        If lDepartment = 1 Then
            dt_Balance_Resule.Columns.Add("VouDepartment")
        End If
        If lSession = 1 Then
            dt_Balance_Resule.Columns.Add("VouSession")
        End If
        If lUser = 1 Then
            dt_Balance_Resule.Columns.Add("VouUser")
        End If
        If lCostCenter = 1 Then
            dt_Balance_Resule.Columns.Add("VouCostObject")
        End If
        If lOjbect = 1 Then
            dt_Balance_Resule.Columns.Add("VouObject")
        End If
        If FinItemProjectType = 1 Then
            dt_Balance_Resule.Columns.Add("VouProject")
        End If

        ' lrecordT collects the rows that carry original-currency amounts. It shares the result
        ' schema so its rows can be copied across by index at the end. It stays empty unless lcurr
        ' = 0.
        Dim lrecordT As DataTable = New DataTable
        lrecordT = dt_Balance_Resule.Clone

        If lcurr = 0 Then
            ' Each source row is visited once in this pass and once in the next. A BeginFlag that
            ' reads as neither 0 nor 1 puts a row in neither pass, so it never reaches the report;
            ' Val of an empty flag is 0, so such a row counts as a period row.
            For index = 0 To dt_BalanceBasic.Rows.Count - 1
                Dim NewRow As DataRow = lrecordT.NewRow
                ' Period rows (BeginFlag 0) are handled in this pass, with their opening from the
                ' opening rows of the same key; opening rows left alone follow in the next one.
                If Val(dt_BalanceBasic.Rows(index)("BeginFlag").ToString) = 0 Then
                    ' data is a deferred query over the whole source; it runs again at each Count
                    ' and First below, and only the first matching opening row is used, so a
                    ' second opening row with the same key contributes nothing here.
                    Dim data = From bucket In dt_BalanceBasic Where Val(bucket("BeginFlag").ToString) = 1 AndAlso SameBalanceKey(bucket, dt_BalanceBasic.Rows(index))

                    Dim dtFinItem As New DataTable
                    ' The account must exist in the account master. Rows(0) is read without a
                    ' count check, so a missing account throws here, and the same holds for every
                    ' GET_MTFinItem call below.
                    dtFinItem = Me.GET_MTFinItem({CStr(Val(dt_BalanceBasic.Rows(index)("FinItemNo").ToString))})
                    NewRow("FinItemLevel") = dtFinItem.Rows(0)("FinItemLevel").ToString()
                    ' The master lookup above and this stored number both go through Val, so
                    ' account text that does not begin with a digit becomes 0 and is looked up as
                    ' account 0.
                    NewRow("FinItemNo") = Val(dt_BalanceBasic.Rows(index)("FinItemNo").ToString)
                    NewRow("FinItemName") = dtFinItem.Rows(0)("FinItemNewNameC").ToString()
                    ' Currency is what GetCurr returns for the source's currency text. Pairing
                    ' above compared the raw source text, while the later merge of total rows
                    ' compares these converted values.
                    NewRow("Currency") = Me.GetCurr(dt_BalanceBasic.Rows(index)("Currency").ToString())
                    If lcurr = 0 Then
                        If data.Count > 0 Then
                            ' The opening side comes from the matched opening row and the period
                            ' side from this row, so a key with opening Original_Debit 500 and a
                            ' period row with Original_Debit 200 gives Initial_Debit_CUR 500 and
                            ' Current_Debit_CUR 200.
                            NewRow("Initial_Debit_CUR") = Val(data.First()("Original_Debit"))
                            NewRow("Initial_Credit_CUR") = Val(data.First()("Original_Credit"))
                        Else
                            ' With no opening row for the key, the opening is 0 and the final
                            ' balance reflects the period movement alone.
                            NewRow("Initial_Debit_CUR") = 0
                            NewRow("Initial_Credit_CUR") = 0
                        End If
                        ' Val reads an empty or null amount as 0, so a missing source value counts
                        ' as zero rather than failing.
                        NewRow("Current_Debit_CUR") = Val(dt_BalanceBasic.Rows(index)("Original_Debit").ToString)
                        NewRow("Current_Credit_CUR") = Val(dt_BalanceBasic.Rows(index)("Original_Credit").ToString)
                        ' Final balance rule, used for both currencies throughout. When
                        ' DebitCreditFlag is 0 the amounts are netted and the result goes to one
                        ' side. Initial debit 500, period debit 200, initial credit 100 and period
                        ' credit 800 give 500 + 200 - 100 - 800 = -200, so final debit is 0 and
                        ' final credit is 200. A net of exactly zero puts 0 on both sides. For any
                        ' other flag the sides are carried separately: final debit 700 and final
                        ' credit 900.
                        If dtFinItem.Rows(0)("DebitCreditFlag").ToString = 0 Then
                            Dim lFinal_Balance As Decimal
                            ' Val reads back the text just stored in this row, so the Initial and
                            ' Current cells must be written before this line; the Double sum is
                            ' converted to Decimal on assignment.
                            lFinal_Balance = Val(NewRow("Initial_Debit_CUR")) + Val(NewRow("Current_Debit_CUR")) - Val(NewRow("Initial_Credit_CUR")) - Val(NewRow("Current_Credit_CUR"))
                            If lFinal_Balance > 0 Then
                                NewRow("Final_Debit_CUR") = lFinal_Balance
                                NewRow("Final_Credit_CUR") = 0
                            Else
                                NewRow("Final_Debit_CUR") = 0
                                ' The negative net is negated, so the credit side holds a positive
                                ' amount.
                                NewRow("Final_Credit_CUR") = 0 - lFinal_Balance
                            End If
                        Else
                            NewRow("Final_Debit_CUR") = Val(NewRow("Initial_Debit_CUR")) + Val(NewRow("Current_Debit_CUR"))

                            NewRow("Final_Credit_CUR") = Val(NewRow("Initial_Credit_CUR")) + Val(NewRow("Current_Credit_CUR"))
                        End If
                    End If
                    If data.Count > 0 Then
                        ' The local opening amounts come from the same matched opening row as the
                        ' original ones above, so both currencies of one report row rest on one
                        ' pair of source rows.
                        NewRow("Initial_Debit_BEN") = Val(data.First()("Local_Debit"))
                        NewRow("Initial_Credit_BEN") = Val(data.First()("Local_Credit"))
                    Else
                        NewRow("Initial_Debit_BEN") = 0
                        NewRow("Initial_Credit_BEN") = 0
                    End If

                    NewRow("Current_Debit_BEN") = Val(dt_BalanceBasic.Rows(index)("Local_Debit").ToString)
                    NewRow("Current_Credit_BEN") = Val(dt_BalanceBasic.Rows(index)("Local_Credit").ToString)
                    ' The flag comes from the account master row fetched above, not from the
                    ' source row.
                    If dtFinItem.Rows(0)("DebitCreditFlag").ToString = 0 Then
                        Dim lFinal_Balance As Decimal
                        lFinal_Balance = Val(NewRow("Initial_Debit_BEN")) + Val(NewRow("Current_Debit_BEN")) - Val(NewRow("Initial_Credit_BEN")) - Val(NewRow("Current_Credit_BEN"))
                        If lFinal_Balance > 0 Then
                            NewRow("Final_Debit_BEN") = lFinal_Balance
                            NewRow("Final_Credit_BEN") = 0
                        Else
                            NewRow("Final_Debit_BEN") = 0
                            NewRow("Final_Credit_BEN") = 0 - lFinal_Balance
                        End If
                    Else
                        NewRow("Final_Debit_BEN") = Val(NewRow("Initial_Debit_BEN")) + Val(NewRow("Current_Debit_BEN"))

                        NewRow("Final_Credit_BEN") = Val(NewRow("Initial_Credit_BEN")) + Val(NewRow("Current_Credit_BEN"))
                    End If


                    If lDepartment = 1 Then
                        Dim dt_Department = New DataTable
                        ' The lookup key is the source row's department code as text and the
                        ' stored value is the master's department name, so result rows hold names
                        ' while pairing of source rows compares codes.
                        dt_Department = Me.GET_MTDepartment({dt_BalanceBasic.Rows(index)("VouDepartment").ToString})
                        ' If the lookup finds no department, the column is left empty rather than
                        ' failing. The section, employee, cost object and object lookups below
                        ' behave the same way.
                        If dt_Department.Rows.Count > 0 Then

                            NewRow("VouDepartment") = dt_Department.Rows(0)("DepartmentNameC").ToString()
                        End If

                    End If
                    If lSession = 1 Then
                        Dim dt_Session = New DataTable
                        dt_Session = Me.GET_MTSection({dt_BalanceBasic.Rows(index)("VouSession").ToString})
                        If dt_Session.Rows.Count > 0 Then

                            NewRow("VouSession") = dt_Session.Rows(0)("SectionNameC").ToString()
                        End If
                    End If


                    If lUser = 1 Then
                        Dim dt_User = New DataTable
                        dt_User = Me.GET_MTEmployee({dt_BalanceBasic.Rows(index)("VouUser").ToString})
                        If dt_User.Rows.Count > 0 Then

                            NewRow("VouUser") = dt_User.Rows(0)("EmployeeNameC").ToString()
                        End If
                    End If


                    If lCostCenter = 1 Then
                        Dim dt_ProfitCenter = New DataTable
                        ' Cost objects are looked up in the profit-centre master, and that
                        ' master's name is stored under VouCostObject.
                        dt_ProfitCenter = Me.GET_MTProfitCenter({dt_BalanceBasic.Rows(index)("VouCostObject").ToString})
                        If dt_ProfitCenter.Rows.Count > 0 Then

                            NewRow("VouCostObject") = dt_ProfitCenter.Rows(0)("ProfitCenterNameC").ToString()
                        End If
                    End If

                    If lOjbect = 1 Then
                        Dim dt_Object = New DataTable
                        dt_Object = Me.GET_MTObject({dt_BalanceBasic.Rows(index)("VouObject").ToString})
                        If dt_Object.Rows.Count > 0 Then

                            NewRow("VouObject") = dt_Object.Rows(0)("ObjectNameC").ToString()
                        End If
                    End If

                    If FinItemProjectType = 1 Then
                        ' Unlike the other five dimensions, the project cell takes whatever
                        ' GetFinpro returns for the numeric value of VouProject, with no row-count
                        ' test in this method; an empty project code reaches GetFinpro as 0.
                        NewRow("VouProject") = Me.GetFinpro(Val(dt_BalanceBasic.Rows(index)("VouProject").ToString))
                    End If
                    ' Only period rows are added here; the row object built at the start of an
                    ' iteration for an opening row is dropped unused.
                    lrecordT.Rows.Add(NewRow)
                End If

            Next


            ' This pass turns opening rows that have no period row of the same key into report
            ' rows of their own, so an account carrying only a brought-forward original-currency
            ' balance still appears.
            For index = 0 To dt_BalanceBasic.Rows.Count - 1
                Dim NewRow As DataRow = lrecordT.NewRow
                If Val(dt_BalanceBasic.Rows(index)("BeginFlag").ToString) = 1 Then
                    ' The reverse of the first pass's query: any period row with this key means
                    ' the first pass already used this opening row.
                    Dim data = From bucket In dt_BalanceBasic Where Val(bucket("BeginFlag").ToString) = 0 AndAlso SameBalanceKey(bucket, dt_BalanceBasic.Rows(index))


                    ' For example, a key with one opening and one period row yields one row from
                    ' the first pass and none here, while a key with only an opening row yields
                    ' its single row here.
                    If data.Count > 0 Then
                        Continue For
                    End If

                    Dim dtFinItem As New DataTable
                    dtFinItem = Me.GET_MTFinItem({CStr(Val(dt_BalanceBasic.Rows(index)("FinItemNo").ToString))})
                    NewRow("FinItemLevel") = dtFinItem.Rows(0)("FinItemLevel").ToString()
                    NewRow("FinItemNo") = Val(dt_BalanceBasic.Rows(index)("FinItemNo").ToString)
                    NewRow("FinItemName") = dtFinItem.Rows(0)("FinItemNewNameC").ToString()
                    NewRow("Currency") = Me.GetCurr(dt_BalanceBasic.Rows(index)("Currency").ToString())
                    If lcurr = 0 Then


                        ' Original_Debit 300 and Original_Credit 0 on an opening row give
                        ' Initial_Debit_CUR 300; with the period columns at 0 and a flag of 0, the
                        ' final debit is also 300.
                        NewRow("Initial_Debit_CUR") = Val(dt_BalanceBasic.Rows(index)("Original_Debit").ToString)
                        NewRow("Initial_Credit_CUR") = Val(dt_BalanceBasic.Rows(index)("Original_Credit").ToString)


                        ' In this pass the original-currency amounts count as opening balance, so
                        ' the period columns are zero and the final balance equals the opening one
                        ' under the rule above.
                        NewRow("Current_Debit_CUR") = 0
                        NewRow("Current_Credit_CUR") = 0

                        If dtFinItem.Rows(0)("DebitCreditFlag").ToString = 0 Then
                            Dim lFinal_Balance As Decimal
                            lFinal_Balance = Val(NewRow("Initial_Debit_CUR")) + Val(NewRow("Current_Debit_CUR")) - Val(NewRow("Initial_Credit_CUR")) - Val(NewRow("Current_Credit_CUR"))
                            If lFinal_Balance > 0 Then
                                NewRow("Final_Debit_CUR") = lFinal_Balance
                                NewRow("Final_Credit_CUR") = 0
                            Else
                                NewRow("Final_Debit_CUR") = 0
                                NewRow("Final_Credit_CUR") = 0 - lFinal_Balance
                            End If
                        Else
                            NewRow("Final_Debit_CUR") = Val(NewRow("Initial_Debit_CUR")) + Val(NewRow("Current_Debit_CUR"))

                            NewRow("Final_Credit_CUR") = Val(NewRow("Initial_Credit_CUR")) + Val(NewRow("Current_Credit_CUR"))
                        End If

                    End If
                    If data.Count > 0 Then
                        NewRow("Initial_Debit_BEN") = Val(data.First()("Local_Debit"))
                        NewRow("Initial_Credit_BEN") = Val(data.First()("Local_Credit"))
                    Else
                        ' The local opening balance is taken from this opening row's own Local
                        ' columns.
                        NewRow("Initial_Debit_BEN") = Val(dt_BalanceBasic.Rows(index)("Local_Debit").ToString)
                        NewRow("Initial_Credit_BEN") = Val(dt_BalanceBasic.Rows(index)("Local_Credit").ToString)

                    End If


                    ' Period local amounts are zero here for the same reason as the
                    ' original-currency ones above.
                    NewRow("Current_Debit_BEN") = 0
                    NewRow("Current_Credit_BEN") = 0
                    If dtFinItem.Rows(0)("DebitCreditFlag").ToString = 0 Then
                        Dim lFinal_Balance As Decimal
                        lFinal_Balance = Val(NewRow("Initial_Debit_BEN")) + Val(NewRow("Current_Debit_BEN")) - Val(NewRow("Initial_Credit_BEN")) - Val(NewRow("Current_Credit_BEN"))
                        If lFinal_Balance > 0 Then
                            NewRow("Final_Debit_BEN") = lFinal_Balance
                            NewRow("Final_Credit_BEN") = 0
                        Else
                            NewRow("Final_Debit_BEN") = 0
                            NewRow("Final_Credit_BEN") = 0 - lFinal_Balance
                        End If
                    Else
                        NewRow("Final_Debit_BEN") = Val(NewRow("Initial_Debit_BEN")) + Val(NewRow("Current_Debit_BEN"))

                        NewRow("Final_Credit_BEN") = Val(NewRow("Initial_Credit_BEN")) + Val(NewRow("Current_Credit_BEN"))
                    End If


                    If lDepartment = 1 Then
                        Dim dt_Department = New DataTable
                        dt_Department = Me.GET_MTDepartment({dt_BalanceBasic.Rows(index)("VouDepartment").ToString})
                        If dt_Department.Rows.Count > 0 Then

                            NewRow("VouDepartment") = dt_Department.Rows(0)("DepartmentNameC").ToString()
                        End If

                    End If
                    If lSession = 1 Then
                        Dim dt_Session = New DataTable
                        dt_Session = Me.GET_MTSection({dt_BalanceBasic.Rows(index)("VouSession").ToString})
                        If dt_Session.Rows.Count > 0 Then

                            NewRow("VouSession") = dt_Session.Rows(0)("SectionNameC").ToString()
                        End If
                    End If


                    If lUser = 1 Then
                        Dim dt_User = New DataTable
                        dt_User = Me.GET_MTEmployee({dt_BalanceBasic.Rows(index)("VouUser").ToString})
                        If dt_User.Rows.Count > 0 Then

                            NewRow("VouUser") = dt_User.Rows(0)("EmployeeNameC").ToString()
                        End If
                    End If


                    If lCostCenter = 1 Then
                        Dim dt_ProfitCenter = New DataTable
                        dt_ProfitCenter = Me.GET_MTProfitCenter({dt_BalanceBasic.Rows(index)("VouCostObject").ToString})
                        If dt_ProfitCenter.Rows.Count > 0 Then

                            NewRow("VouCostObject") = dt_ProfitCenter.Rows(0)("ProfitCenterNameC").ToString()
                        End If
                    End If

                    If lOjbect = 1 Then
                        Dim dt_Object = New DataTable
                        dt_Object = Me.GET_MTObject({dt_BalanceBasic.Rows(index)("VouObject").ToString})
                        If dt_Object.Rows.Count > 0 Then

                            NewRow("VouObject") = dt_Object.Rows(0)("ObjectNameC").ToString()
                        End If
                    End If

                    If FinItemProjectType = 1 Then
                        NewRow("VouProject") = Me.GetFinpro(Val(dt_BalanceBasic.Rows(index)("VouProject").ToString))
                    End If
                    ' Rows of this pass follow every first-pass row in lrecordT, so period-based
                    ' rows come before opening-only rows until the final sort orders the report by
                    ' account.
                    lrecordT.Rows.Add(NewRow)
                End If

            Next

        End If

        ' dt_CurrentT holds local-currency rows built from dt_Balance_Before, keyed by account and
        ' all six dimensions. Its account numbers decide which period and total rows reach the
        ' result.
        Dim dt_CurrentT As New DataTable
        dt_CurrentT = dt_Balance_Resule.Clone

        For index As Integer = 0 To dt_Balance_Before.Rows.Count - 1
            Dim NewRow As DataRow = dt_CurrentT.NewRow

            ' Only period rows start a dt_CurrentT row here; an opening row with the same key
            ' supplies only its Local amounts as the opening balance, through the query below.
            If Val(dt_Balance_Before.Rows(index)("BeginFlag").ToString) = 0 Then

                ' This source was fetched with the caller's flags, so pairing here uses the
                ' dimensions the returned table carries, whatever lDetail is.
                Dim data = From bucket In dt_Balance_Before Where Val(bucket("BeginFlag").ToString) = 1 AndAlso SameBalanceKey(bucket, dt_Balance_Before.Rows(index))

                Dim dtFinItem As New DataTable
                dtFinItem = Me.GET_MTFinItem({CStr(Val(dt_Balance_Before.Rows(index)("FinItemNo").ToString))})

                NewRow("FinItemLevel") = dtFinItem.Rows(0)("FinItemLevel").ToString()
                NewRow("FinItemNo") = Val(dt_Balance_Before.Rows(index)("FinItemNo").ToString)
                NewRow("FinItemName") = dtFinItem.Rows(0)("FinItemNewNameC").ToString()
                ' dt_CurrentT rows are copied into the result only after total rows have been
                ' merged, so no total is ever added into them.
                NewRow("Currency") = Me.GetCurr(dt_Balance_Before.Rows(index)("Currency").ToString())

                ' This source supplies only local-currency amounts. Every _CUR column is set to
                ' zero whether or not a match was found.
                If lcurr = 0 Then
                    If data.Count > 0 Then
                        NewRow("Initial_Debit_CUR") = 0
                        NewRow("Initial_Credit_CUR") = 0
                    Else
                        NewRow("Initial_Debit_CUR") = 0
                        NewRow("Initial_Credit_CUR") = 0
                    End If
                    NewRow("Current_Debit_CUR") = 0
                    NewRow("Current_Credit_CUR") = 0
                    NewRow("Final_Debit_CUR") = 0
                    NewRow("Final_Credit_CUR") = 0

                End If

                If data.Count > 0 Then
                    ' Opening Local_Debit 1000 and Local_Credit 0 with period Local_Debit 250 and
                    ' Local_Credit 400 give Initial 1000 and 0 and Current 250 and 400; with flag
                    ' 0 the net is 1000 + 250 - 0 - 400 = 850, so Final_Debit_BEN is 850 and
                    ' Final_Credit_BEN is 0.
                    NewRow("Initial_Debit_BEN") = Val(data.First()("Local_Debit"))
                    NewRow("Initial_Credit_BEN") = Val(data.First()("Local_Credit"))
                Else
                    NewRow("Initial_Debit_BEN") = 0
                    NewRow("Initial_Credit_BEN") = 0
                End If

                NewRow("Current_Debit_BEN") = Val(dt_Balance_Before.Rows(index)("Local_Debit").ToString)
                NewRow("Current_Credit_BEN") = Val(dt_Balance_Before.Rows(index)("Local_Credit").ToString)
                If dtFinItem.Rows(0)("DebitCreditFlag").ToString = 0 Then
                    Dim lFinal_Balance As Decimal
                    lFinal_Balance = Val(NewRow("Initial_Debit_BEN")) + Val(NewRow("Current_Debit_BEN")) - Val(NewRow("Initial_Credit_BEN")) - Val(NewRow("Current_Credit_BEN"))
                    If lFinal_Balance > 0 Then
                        NewRow("Final_Debit_BEN") = lFinal_Balance
                        NewRow("Final_Credit_BEN") = 0
                    Else
                        NewRow("Final_Debit_BEN") = 0
                        NewRow("Final_Credit_BEN") = 0 - lFinal_Balance
                    End If
                Else
                    NewRow("Final_Debit_BEN") = Val(NewRow("Initial_Debit_BEN")) + Val(NewRow("Current_Debit_BEN"))

                    NewRow("Final_Credit_BEN") = Val(NewRow("Initial_Credit_BEN")) + Val(NewRow("Current_Credit_BEN"))
                End If


                ' dt_CurrentT gets dimension names whenever a flag is 1, independent of lDetail,
                ' unlike dt_BalancePeriod and dt_BalanceTotal, whose names are written only with
                ' lDetail = 1.
                If lDepartment = 1 Then
                    Dim dt_Department = New DataTable
                    dt_Department = Me.GET_MTDepartment({dt_Balance_Before.Rows(index)("VouDepartment").ToString})
                    If dt_Department.Rows.Count > 0 Then

                        NewRow("VouDepartment") = dt_Department.Rows(0)("DepartmentNameC").ToString()
                    End If

                End If
                If lSession = 1 Then
                    Dim dt_Session = New DataTable
                    dt_Session = Me.GET_MTSection({dt_Balance_Before.Rows(index)("VouSession").ToString})
                    If dt_Session.Rows.Count > 0 Then

                        NewRow("VouSession") = dt_Session.Rows(0)("SectionNameC").ToString()
                    End If
                End If


                If lUser = 1 Then
                    Dim dt_User = New DataTable
                    dt_User = Me.GET_MTEmployee({dt_Balance_Before.Rows(index)("VouUser").ToString})
                    If dt_User.Rows.Count > 0 Then

                        NewRow("VouUser") = dt_User.Rows(0)("EmployeeNameC").ToString()
                    End If
                End If


                If lCostCenter = 1 Then
                    Dim dt_ProfitCenter = New DataTable
                    dt_ProfitCenter = Me.GET_MTProfitCenter({dt_Balance_Before.Rows(index)("VouCostObject").ToString})
                    If dt_ProfitCenter.Rows.Count > 0 Then

                        NewRow("VouCostObject") = dt_ProfitCenter.Rows(0)("ProfitCenterNameC").ToString()
                    End If
                End If

                If lOjbect = 1 Then
                    Dim dt_Object = New DataTable
                    dt_Object = Me.GET_MTObject({dt_Balance_Before.Rows(index)("VouObject").ToString})
                    If dt_Object.Rows.Count > 0 Then

                        NewRow("VouObject") = dt_Object.Rows(0)("ObjectNameC").ToString()
                    End If
                End If

                If FinItemProjectType = 1 Then
                    NewRow("VouProject") = Me.GetFinpro(Val(dt_Balance_Before.Rows(index)("VouProject").ToString))
                End If


                ' Each row added here also serves as an anchor for the prefix test that decides
                ' which period and total rows are kept.
                dt_CurrentT.Rows.Add(NewRow)
            End If

        Next

        ' Second pass over the same source. An opening-balance row is added only when the first
        ' pass produced no row for the same account and dimensions. Its opening amounts fill the
        ' Initial columns, the period columns are zero, and the final balance follows from the
        ' opening amounts alone.
        For index As Integer = 0 To dt_Balance_Before.Rows.Count - 1
            Dim NewRow As DataRow = dt_CurrentT.NewRow

            ' An opening row whose key also has a period row was already folded into that row by
            ' the first pass and is skipped below.
            If Val(dt_Balance_Before.Rows(index)("BeginFlag").ToString) = 1 Then


                Dim data = From bucket In dt_Balance_Before Where Val(bucket("BeginFlag").ToString) = 0 AndAlso SameBalanceKey(bucket, dt_Balance_Before.Rows(index))

                If data.Count > 0 Then
                    Continue For
                End If
                Dim dtFinItem As New DataTable
                dtFinItem = Me.GET_MTFinItem({CStr(Val(dt_Balance_Before.Rows(index)("FinItemNo").ToString))})

                NewRow("FinItemLevel") = dtFinItem.Rows(0)("FinItemLevel").ToString()
                NewRow("FinItemNo") = Val(dt_Balance_Before.Rows(index)("FinItemNo").ToString)
                NewRow("FinItemName") = dtFinItem.Rows(0)("FinItemNewNameC").ToString()
                NewRow("Currency") = Me.GetCurr(dt_Balance_Before.Rows(index)("Currency").ToString())

                If lcurr = 0 Then
                    NewRow("Initial_Debit_CUR") = 0
                    NewRow("Initial_Credit_CUR") = 0
                    NewRow("Current_Debit_CUR") = 0
                    NewRow("Current_Credit_CUR") = 0
                    NewRow("Final_Debit_CUR") = 0
                    NewRow("Final_Credit_CUR") = 0

                End If

                ' Stored as raw text without Val. The Val calls in the balance computation below
                ' read an empty value as 0.
                NewRow("Initial_Debit_BEN") = dt_Balance_Before.Rows(index)("Local_Debit").ToString
                NewRow("Initial_Credit_BEN") = dt_Balance_Before.Rows(index)("Local_Credit").ToString

                NewRow("Current_Debit_BEN") = 0
                NewRow("Current_Credit_BEN") = 0
                ' With the period columns at 0 the net is simply opening debit minus opening
                ' credit: opening 600 debit and 150 credit with flag 0 give Final_Debit_BEN 450
                ' and Final_Credit_BEN 0, and with any other flag 600 and 150.
                If dtFinItem.Rows(0)("DebitCreditFlag").ToString = 0 Then
                    Dim lFinal_Balance As Decimal
                    lFinal_Balance = Val(NewRow("Initial_Debit_BEN")) + Val(NewRow("Current_Debit_BEN")) - Val(NewRow("Initial_Credit_BEN")) - Val(NewRow("Current_Credit_BEN"))
                    If lFinal_Balance > 0 Then
                        NewRow("Final_Debit_BEN") = lFinal_Balance
                        NewRow("Final_Credit_BEN") = 0
                    Else
                        NewRow("Final_Debit_BEN") = 0
                        NewRow("Final_Credit_BEN") = 0 - lFinal_Balance
                    End If
                Else
                    NewRow("Final_Debit_BEN") = Val(NewRow("Initial_Debit_BEN")) + Val(NewRow("Current_Debit_BEN"))

                    NewRow("Final_Credit_BEN") = Val(NewRow("Initial_Credit_BEN")) + Val(NewRow("Current_Credit_BEN"))
                End If


                If lDepartment = 1 Then
                    Dim dt_Department = New DataTable
                    dt_Department = Me.GET_MTDepartment({dt_Balance_Before.Rows(index)("VouDepartment").ToString})
                    If dt_Department.Rows.Count > 0 Then

                        NewRow("VouDepartment") = dt_Department.Rows(0)("DepartmentNameC").ToString()
                    End If

                End If
                If lSession = 1 Then
                    Dim dt_Session = New DataTable
                    dt_Session = Me.GET_MTSection({dt_Balance_Before.Rows(index)("VouSession").ToString})
                    If dt_Session.Rows.Count > 0 Then

                        NewRow("VouSession") = dt_Session.Rows(0)("SectionNameC").ToString()
                    End If
                End If


                If lUser = 1 Then
                    Dim dt_User = New DataTable
                    dt_User = Me.GET_MTEmployee({dt_Balance_Before.Rows(index)("VouUser").ToString})
                    If dt_User.Rows.Count > 0 Then

                        NewRow("VouUser") = dt_User.Rows(0)("EmployeeNameC").ToString()
                    End If
                End If


                If lCostCenter = 1 Then
                    Dim dt_ProfitCenter = New DataTable
                    dt_ProfitCenter = Me.GET_MTProfitCenter({dt_Balance_Before.Rows(index)("VouCostObject").ToString})
                    If dt_ProfitCenter.Rows.Count > 0 Then

                        NewRow("VouCostObject") = dt_ProfitCenter.Rows(0)("ProfitCenterNameC").ToString()
                    End If
                End If

                If lOjbect = 1 Then
                    Dim dt_Object = New DataTable
                    dt_Object = Me.GET_MTObject({dt_Balance_Before.Rows(index)("VouObject").ToString})
                    If dt_Object.Rows.Count > 0 Then

                        NewRow("VouObject") = dt_Object.Rows(0)("ObjectNameC").ToString()
                    End If
                End If

                If FinItemProjectType = 1 Then
                    NewRow("VouProject") = Me.GetFinpro(Val(dt_Balance_Before.Rows(index)("VouProject").ToString))
                End If


                ' dt_CurrentT now holds one row for each period row of the source, plus one for
                ' each opening row whose key has no period row.
                dt_CurrentT.Rows.Add(NewRow)

            End If

        Next

        ' dt_BalancePeriod is built from dt_Balance_Before_N in two passes: period rows first,
        ' then opening-only rows, matched by account and the dimensions carried, as for dt_CurrentT.
        Dim dt_BalancePeriod As DataTable = dt_Balance_Resule.Clone

        ' Same two-pass pairing as for dt_CurrentT, but with lDetail = 0 this source was fetched
        ' with every flag at 0, so its rows and their pairing carry only whatever breakdown the
        ' returned table has.
        For index As Integer = 0 To dt_Balance_Before_N.Rows.Count - 1
            Dim NewRow As DataRow = dt_BalancePeriod.NewRow

            If Val(dt_Balance_Before_N.Rows(index)("BeginFlag").ToString) = 0 Then


                Dim data = From bucket In dt_Balance_Before_N Where Val(bucket("BeginFlag").ToString) = 1 AndAlso SameBalanceKey(bucket, dt_Balance_Before_N.Rows(index))

                Dim dtFinItem As New DataTable
                dtFinItem = Me.GET_MTFinItem({CStr(Val(dt_Balance_Before_N.Rows(index)("FinItemNo").ToString))})

                NewRow("FinItemLevel") = dtFinItem.Rows(0)("FinItemLevel").ToString()
                ' These rows include roll-up accounts; whether a row survives is decided later by
                ' the prefix test against dt_CurrentT, not here.
                NewRow("FinItemNo") = Val(dt_Balance_Before_N.Rows(index)("FinItemNo").ToString)
                NewRow("FinItemName") = dtFinItem.Rows(0)("FinItemNewNameC").ToString()
                NewRow("Currency") = Me.GetCurr(dt_Balance_Before_N.Rows(index)("Currency").ToString())

                If lcurr = 0 Then
                    NewRow("Initial_Debit_CUR") = 0
                    NewRow("Initial_Credit_CUR") = 0
                    NewRow("Current_Debit_CUR") = 0
                    NewRow("Current_Credit_CUR") = 0
                    NewRow("Final_Debit_CUR") = 0
                    NewRow("Final_Credit_CUR") = 0

                End If
                ' Only the local columns carry amounts in this table; each _CUR cell was zeroed
                ' just above, so in the original-currency mode these rows show 0 there.
                If data.Count > 0 Then
                    NewRow("Initial_Debit_BEN") = Val(data.First()("Local_Debit"))
                    NewRow("Initial_Credit_BEN") = Val(data.First()("Local_Credit"))
                Else
                    NewRow("Initial_Debit_BEN") = 0
                    NewRow("Initial_Credit_BEN") = 0
                End If


                ' Period local amounts from this source, with the opening amounts of the matched
                ' opening row, feed the netting rule below as for dt_CurrentT.
                NewRow("Current_Debit_BEN") = Val(dt_Balance_Before_N.Rows(index)("Local_Debit").ToString)
                NewRow("Current_Credit_BEN") = Val(dt_Balance_Before_N.Rows(index)("Local_Credit").ToString)
                If dtFinItem.Rows(0)("DebitCreditFlag").ToString = 0 Then
                    Dim lFinal_Balance As Decimal
                    lFinal_Balance = Val(NewRow("Initial_Debit_BEN")) + Val(NewRow("Current_Debit_BEN")) - Val(NewRow("Initial_Credit_BEN")) - Val(NewRow("Current_Credit_BEN"))
                    If lFinal_Balance > 0 Then
                        NewRow("Final_Debit_BEN") = lFinal_Balance
                        NewRow("Final_Credit_BEN") = 0
                    Else
                        NewRow("Final_Debit_BEN") = 0
                        NewRow("Final_Credit_BEN") = 0 - lFinal_Balance
                    End If
                Else
                    NewRow("Final_Debit_BEN") = Val(NewRow("Initial_Debit_BEN")) + Val(NewRow("Current_Debit_BEN"))

                    NewRow("Final_Credit_BEN") = Val(NewRow("Initial_Credit_BEN")) + Val(NewRow("Current_Credit_BEN"))
                End If

                ' Dimension names are written only when lDetail = 1. With lDetail = 0 these
                ' columns stay empty even if a dimension flag is 1.
                If lDetail = 1 Then
                    ' Inside the lDetail test each dimension is filled only if its own flag is
                    ' also 1, so lDetail = 1 with every flag 0 fills nothing.
                    If lDepartment = 1 Then
                        Dim dt_Department = New DataTable
                        dt_Department = Me.GET_MTDepartment({dt_Balance_Before_N.Rows(index)("VouDepartment").ToString})
                        If dt_Department.Rows.Count > 0 Then

                            NewRow("VouDepartment") = dt_Department.Rows(0)("DepartmentNameC").ToString()
                        End If

                    End If
                    If lSession = 1 Then
                        Dim dt_Session = New DataTable
                        dt_Session = Me.GET_MTSection({dt_Balance_Before_N.Rows(index)("VouSession").ToString})
                        If dt_Session.Rows.Count > 0 Then

                            NewRow("VouSession") = dt_Session.Rows(0)("SectionNameC").ToString()
                        End If
                    End If


                    If lUser = 1 Then
                        Dim dt_User = New DataTable
                        dt_User = Me.GET_MTEmployee({dt_Balance_Before_N.Rows(index)("VouUser").ToString})
                        If dt_User.Rows.Count > 0 Then

                            NewRow("VouUser") = dt_User.Rows(0)("EmployeeNameC").ToString()
                        End If
                    End If


                    If lCostCenter = 1 Then
                        Dim dt_ProfitCenter = New DataTable
                        dt_ProfitCenter = Me.GET_MTProfitCenter({dt_Balance_Before_N.Rows(index)("VouCostObject").ToString})
                        If dt_ProfitCenter.Rows.Count > 0 Then

                            NewRow("VouCostObject") = dt_ProfitCenter.Rows(0)("ProfitCenterNameC").ToString()
                        End If
                    End If

                    If lOjbect = 1 Then
                        Dim dt_Object = New DataTable
                        dt_Object = Me.GET_MTObject({dt_Balance_Before_N.Rows(index)("VouObject").ToString})
                        If dt_Object.Rows.Count > 0 Then

                            NewRow("VouObject") = dt_Object.Rows(0)("ObjectNameC").ToString()
                        End If
                    End If

                    If FinItemProjectType = 1 Then
                        NewRow("VouProject") = Me.GetFinpro(Val(dt_Balance_Before_N.Rows(index)("VouProject").ToString))
                    End If
                End If

                ' Period rows of dt_BalancePeriod precede its opening-only rows, and the roll-up
                ' loop below copies them in that order.
                dt_BalancePeriod.Rows.Add(NewRow)
            End If

        Next

        ' Opening-only rows of the period source, skipped when the first pass already paired them.
        For index As Integer = 0 To dt_Balance_Before_N.Rows.Count - 1
            Dim NewRow As DataRow = dt_BalancePeriod.NewRow

            If Val(dt_Balance_Before_N.Rows(index)("BeginFlag").ToString) = 1 Then

                Dim data = From bucket In dt_Balance_Before_N Where Val(bucket("BeginFlag").ToString) = 0 AndAlso SameBalanceKey(bucket, dt_Balance_Before_N.Rows(index))


                If data.Count > 0 Then
                    Continue For
                End If
                Dim dtFinItem As New DataTable
                dtFinItem = Me.GET_MTFinItem({CStr(Val(dt_Balance_Before_N.Rows(index)("FinItemNo").ToString))})

                NewRow("FinItemLevel") = dtFinItem.Rows(0)("FinItemLevel").ToString()
                NewRow("FinItemNo") = Val(dt_Balance_Before_N.Rows(index)("FinItemNo").ToString)
                NewRow("FinItemName") = dtFinItem.Rows(0)("FinItemNewNameC").ToString()
                NewRow("Currency") = Me.GetCurr(dt_Balance_Before_N.Rows(index)("Currency").ToString())

                If lcurr = 0 Then
                    NewRow("Initial_Debit_CUR") = 0
                    NewRow("Initial_Credit_CUR") = 0
                    NewRow("Current_Debit_CUR") = 0
                    NewRow("Current_Credit_CUR") = 0
                    NewRow("Final_Debit_CUR") = 0
                    NewRow("Final_Credit_CUR") = 0

                End If

                ' Unlike the matching dt_CurrentT pass, the opening amounts go through Val before
                ' being stored, so an empty source value is written as 0 rather than as empty
                ' text.
                NewRow("Initial_Debit_BEN") = Val(dt_Balance_Before_N.Rows(index)("Local_Debit").ToString)
                NewRow("Initial_Credit_BEN") = Val(dt_Balance_Before_N.Rows(index)("Local_Credit").ToString)


                NewRow("Current_Debit_BEN") = 0
                NewRow("Current_Credit_BEN") = 0
                If dtFinItem.Rows(0)("DebitCreditFlag").ToString = 0 Then
                    Dim lFinal_Balance As Decimal
                    lFinal_Balance = Val(NewRow("Initial_Debit_BEN")) + Val(NewRow("Current_Debit_BEN")) - Val(NewRow("Initial_Credit_BEN")) - Val(NewRow("Current_Credit_BEN"))
                    If lFinal_Balance > 0 Then
                        NewRow("Final_Debit_BEN") = lFinal_Balance
                        NewRow("Final_Credit_BEN") = 0
                    Else
                        NewRow("Final_Debit_BEN") = 0
                        NewRow("Final_Credit_BEN") = 0 - lFinal_Balance
                    End If
                Else
                    NewRow("Final_Debit_BEN") = Val(NewRow("Initial_Debit_BEN")) + Val(NewRow("Current_Debit_BEN"))

                    NewRow("Final_Credit_BEN") = Val(NewRow("Initial_Credit_BEN")) + Val(NewRow("Current_Credit_BEN"))
                End If

                If lDetail = 1 Then
                    If lDepartment = 1 Then
                        Dim dt_Department = New DataTable
                        dt_Department = Me.GET_MTDepartment({dt_Balance_Before_N.Rows(index)("VouDepartment").ToString})
                        If dt_Department.Rows.Count > 0 Then

                            NewRow("VouDepartment") = dt_Department.Rows(0)("DepartmentNameC").ToString()
                        End If

                    End If
                    If lSession = 1 Then
                        Dim dt_Session = New DataTable
                        dt_Session = Me.GET_MTSection({dt_Balance_Before_N.Rows(index)("VouSession").ToString})
                        If dt_Session.Rows.Count > 0 Then

                            NewRow("VouSession") = dt_Session.Rows(0)("SectionNameC").ToString()
                        End If
                    End If


                    If lUser = 1 Then
                        Dim dt_User = New DataTable
                        dt_User = Me.GET_MTEmployee({dt_Balance_Before_N.Rows(index)("VouUser").ToString})
                        If dt_User.Rows.Count > 0 Then

                            NewRow("VouUser") = dt_User.Rows(0)("EmployeeNameC").ToString()
                        End If
                    End If


                    If lCostCenter = 1 Then
                        Dim dt_ProfitCenter = New DataTable
                        dt_ProfitCenter = Me.GET_MTProfitCenter({dt_Balance_Before_N.Rows(index)("VouCostObject").ToString})
                        If dt_ProfitCenter.Rows.Count > 0 Then

                            NewRow("VouCostObject") = dt_ProfitCenter.Rows(0)("ProfitCenterNameC").ToString()
                        End If
                    End If

                    If lOjbect = 1 Then
                        Dim dt_Object = New DataTable
                        dt_Object = Me.GET_MTObject({dt_Balance_Before_N.Rows(index)("VouObject").ToString})
                        If dt_Object.Rows.Count > 0 Then

                            NewRow("VouObject") = dt_Object.Rows(0)("ObjectNameC").ToString()
                        End If
                    End If

                    If FinItemProjectType = 1 Then
                        NewRow("VouProject") = Me.GetFinpro(Val(dt_Balance_Before_N.Rows(index)("VouProject").ToString))
                    End If
                End If

                ' dt_BalancePeriod is complete here; its rows reach the result only through the
                ' roll-up loop below.
                dt_BalancePeriod.Rows.Add(NewRow)
            End If

        Next


        ' dt_BalanceTotal is built from dt_Balance_Current_N exactly like dt_BalancePeriod and is
        ' merged into the result after it.
        Dim dt_BalanceTotal As DataTable = dt_Balance_Resule.Clone


        ' Its rows stay apart from dt_BalancePeriod until the merge, where one with the key of an
        ' existing result row is added into that row.
        For index As Integer = 0 To dt_Balance_Current_N.Rows.Count - 1
            Dim NewRow As DataRow = dt_BalanceTotal.NewRow

            If Val(dt_Balance_Current_N.Rows(index)("BeginFlag").ToString) = 0 Then


                ' Opening rows of the total source pair with that source's own period rows only;
                ' no row here is paired with a row of the period source.
                Dim data = From bucket In dt_Balance_Current_N Where Val(bucket("BeginFlag").ToString) = 1 AndAlso SameBalanceKey(bucket, dt_Balance_Current_N.Rows(index))

                Dim dtFinItem As New DataTable
                dtFinItem = Me.GET_MTFinItem({CStr(Val(dt_Balance_Current_N.Rows(index)("FinItemNo").ToString))})

                NewRow("FinItemLevel") = dtFinItem.Rows(0)("FinItemLevel").ToString()
                NewRow("FinItemNo") = Val(dt_Balance_Current_N.Rows(index)("FinItemNo").ToString)
                NewRow("FinItemName") = dtFinItem.Rows(0)("FinItemNewNameC").ToString()
                ' The Currency text stored here is part of the key the merge compares against
                ' result rows, so a total row and a period row match only when GetCurr gives both
                ' the same text.
                NewRow("Currency") = Me.GetCurr(dt_Balance_Current_N.Rows(index)("Currency").ToString())

                If lcurr = 0 Then
                    NewRow("Initial_Debit_CUR") = 0
                    NewRow("Initial_Credit_CUR") = 0
                    NewRow("Current_Debit_CUR") = 0
                    NewRow("Current_Credit_CUR") = 0
                    NewRow("Final_Debit_CUR") = 0
                    NewRow("Final_Credit_CUR") = 0

                End If
                If data.Count > 0 Then
                    NewRow("Initial_Debit_BEN") = Val(data.First()("Local_Debit"))
                    NewRow("Initial_Credit_BEN") = Val(data.First()("Local_Credit"))
                Else
                    NewRow("Initial_Debit_BEN") = 0
                    NewRow("Initial_Credit_BEN") = 0
                End If


                ' With flag 0 and no opening row, period debit 300 and credit 120 net to 180, so
                ' the row gets Final_Debit_BEN 180 and Final_Credit_BEN 0.
                NewRow("Current_Debit_BEN") = Val(dt_Balance_Current_N.Rows(index)("Local_Debit").ToString)
                NewRow("Current_Credit_BEN") = Val(dt_Balance_Current_N.Rows(index)("Local_Credit").ToString)
                If dtFinItem.Rows(0)("DebitCreditFlag").ToString = 0 Then
                    Dim lFinal_Balance As Decimal
                    lFinal_Balance = Val(NewRow("Initial_Debit_BEN")) + Val(NewRow("Current_Debit_BEN")) - Val(NewRow("Initial_Credit_BEN")) - Val(NewRow("Current_Credit_BEN"))
                    If lFinal_Balance > 0 Then
                        NewRow("Final_Debit_BEN") = lFinal_Balance
                        NewRow("Final_Credit_BEN") = 0
                    Else
                        NewRow("Final_Debit_BEN") = 0
                        NewRow("Final_Credit_BEN") = 0 - lFinal_Balance
                    End If
                Else
                    NewRow("Final_Debit_BEN") = Val(NewRow("Initial_Debit_BEN")) + Val(NewRow("Current_Debit_BEN"))

                    NewRow("Final_Credit_BEN") = Val(NewRow("Initial_Credit_BEN")) + Val(NewRow("Current_Credit_BEN"))
                End If

                ' With lDetail = 0 the dimension cells stay empty on both total and period rows,
                ' so the merge then compares equal empty values and in effect matches on account
                ' and currency alone.
                If lDetail = 1 Then
                    If lDepartment = 1 Then
                        Dim dt_Department = New DataTable
                        dt_Department = Me.GET_MTDepartment({dt_Balance_Current_N.Rows(index)("VouDepartment").ToString})
                        If dt_Department.Rows.Count > 0 Then

                            NewRow("VouDepartment") = dt_Department.Rows(0)("DepartmentNameC").ToString()
                        End If

                    End If
                    If lSession = 1 Then
                        Dim dt_Session = New DataTable
                        dt_Session = Me.GET_MTSection({dt_Balance_Current_N.Rows(index)("VouSession").ToString})
                        If dt_Session.Rows.Count > 0 Then

                            NewRow("VouSession") = dt_Session.Rows(0)("SectionNameC").ToString()
                        End If
                    End If


                    If lUser = 1 Then
                        Dim dt_User = New DataTable
                        dt_User = Me.GET_MTEmployee({dt_Balance_Current_N.Rows(index)("VouUser").ToString})
                        If dt_User.Rows.Count > 0 Then

                            NewRow("VouUser") = dt_User.Rows(0)("EmployeeNameC").ToString()
                        End If
                    End If


                    If lCostCenter = 1 Then
                        Dim dt_ProfitCenter = New DataTable
                        dt_ProfitCenter = Me.GET_MTProfitCenter({dt_Balance_Current_N.Rows(index)("VouCostObject").ToString})
                        If dt_ProfitCenter.Rows.Count > 0 Then

                            NewRow("VouCostObject") = dt_ProfitCenter.Rows(0)("ProfitCenterNameC").ToString()
                        End If
                    End If

                    If lOjbect = 1 Then
                        Dim dt_Object = New DataTable
                        dt_Object = Me.GET_MTObject({dt_Balance_Current_N.Rows(index)("VouObject").ToString})
                        If dt_Object.Rows.Count > 0 Then

                            NewRow("VouObject") = dt_Object.Rows(0)("ObjectNameC").ToString()
                        End If
                    End If

                    If FinItemProjectType = 1 Then
                        NewRow("VouProject") = Me.GetFinpro(Val(dt_Balance_Current_N.Rows(index)("VouProject").ToString))
                    End If
                End If

                dt_BalanceTotal.Rows.Add(NewRow)
            End If

        Next

        ' Opening-only rows of the total source follow, under the same skip rule as the other
        ' second passes.
        For index As Integer = 0 To dt_Balance_Current_N.Rows.Count - 1
            Dim NewRow As DataRow = dt_BalanceTotal.NewRow

            If Val(dt_Balance_Current_N.Rows(index)("BeginFlag").ToString) = 1 Then


                Dim data = From bucket In dt_Balance_Current_N Where Val(bucket("BeginFlag").ToString) = 0 AndAlso SameBalanceKey(bucket, dt_Balance_Current_N.Rows(index))


                If data.Count > 0 Then
                    Continue For
                End If
                Dim dtFinItem As New DataTable
                dtFinItem = Me.GET_MTFinItem({CStr(Val(dt_Balance_Current_N.Rows(index)("FinItemNo").ToString))})

                NewRow("FinItemLevel") = dtFinItem.Rows(0)("FinItemLevel").ToString()
                NewRow("FinItemNo") = Val(dt_Balance_Current_N.Rows(index)("FinItemNo").ToString)
                NewRow("FinItemName") = dtFinItem.Rows(0)("FinItemNewNameC").ToString()
                NewRow("Currency") = Me.GetCurr(dt_Balance_Current_N.Rows(index)("Currency").ToString())

                If lcurr = 0 Then
                    NewRow("Initial_Debit_CUR") = 0
                    NewRow("Initial_Credit_CUR") = 0
                    NewRow("Current_Debit_CUR") = 0
                    NewRow("Current_Credit_CUR") = 0
                    NewRow("Final_Debit_CUR") = 0
                    NewRow("Final_Credit_CUR") = 0

                End If

                ' Val is applied here as in the period source, so empty opening amounts are stored
                ' as 0.
                NewRow("Initial_Debit_BEN") = Val(dt_Balance_Current_N.Rows(index)("Local_Debit").ToString)
                NewRow("Initial_Credit_BEN") = Val(dt_Balance_Current_N.Rows(index)("Local_Credit").ToString)


                NewRow("Current_Debit_BEN") = 0
                NewRow("Current_Credit_BEN") = 0
                If dtFinItem.Rows(0)("DebitCreditFlag").ToString = 0 Then
                    Dim lFinal_Balance As Decimal
                    lFinal_Balance = Val(NewRow("Initial_Debit_BEN")) + Val(NewRow("Current_Debit_BEN")) - Val(NewRow("Initial_Credit_BEN")) - Val(NewRow("Current_Credit_BEN"))
                    If lFinal_Balance > 0 Then
                        NewRow("Final_Debit_BEN") = lFinal_Balance
                        NewRow("Final_Credit_BEN") = 0
                    Else
                        NewRow("Final_Debit_BEN") = 0
                        NewRow("Final_Credit_BEN") = 0 - lFinal_Balance
                    End If
                Else
                    NewRow("Final_Debit_BEN") = Val(NewRow("Initial_Debit_BEN")) + Val(NewRow("Current_Debit_BEN"))

                    NewRow("Final_Credit_BEN") = Val(NewRow("Initial_Credit_BEN")) + Val(NewRow("Current_Credit_BEN"))
                End If

                If lDetail = 1 Then
                    If lDepartment = 1 Then
                        Dim dt_Department = New DataTable
                        dt_Department = Me.GET_MTDepartment({dt_Balance_Current_N.Rows(index)("VouDepartment").ToString})
                        If dt_Department.Rows.Count > 0 Then

                            NewRow("VouDepartment") = dt_Department.Rows(0)("DepartmentNameC").ToString()
                        End If

                    End If
                    If lSession = 1 Then
                        Dim dt_Session = New DataTable
                        dt_Session = Me.GET_MTSection({dt_Balance_Current_N.Rows(index)("VouSession").ToString})
                        If dt_Session.Rows.Count > 0 Then

                            NewRow("VouSession") = dt_Session.Rows(0)("SectionNameC").ToString()
                        End If
                    End If


                    If lUser = 1 Then
                        Dim dt_User = New DataTable
                        dt_User = Me.GET_MTEmployee({dt_Balance_Current_N.Rows(index)("VouUser").ToString})
                        If dt_User.Rows.Count > 0 Then

                            NewRow("VouUser") = dt_User.Rows(0)("EmployeeNameC").ToString()
                        End If
                    End If


                    If lCostCenter = 1 Then
                        Dim dt_ProfitCenter = New DataTable
                        dt_ProfitCenter = Me.GET_MTProfitCenter({dt_Balance_Current_N.Rows(index)("VouCostObject").ToString})
                        If dt_ProfitCenter.Rows.Count > 0 Then

                            NewRow("VouCostObject") = dt_ProfitCenter.Rows(0)("ProfitCenterNameC").ToString()
                        End If
                    End If

                    If lOjbect = 1 Then
                        Dim dt_Object = New DataTable
                        dt_Object = Me.GET_MTObject({dt_Balance_Current_N.Rows(index)("VouObject").ToString})
                        If dt_Object.Rows.Count > 0 Then

                            NewRow("VouObject") = dt_Object.Rows(0)("ObjectNameC").ToString()
                        End If
                    End If

                    If FinItemProjectType = 1 Then
                        NewRow("VouProject") = Me.GetFinpro(Val(dt_Balance_Current_N.Rows(index)("VouProject").ToString))
                    End If
                End If

                ' dt_BalanceTotal is complete; it feeds only the merge loop below.
                dt_BalanceTotal.Rows.Add(NewRow)
            End If

        Next

        ' A roll-up row is carried into the result when an account of dt_CurrentT lies under it
        ' (its number starts with the roll-up's).
        For index As Integer = 0 To dt_BalancePeriod.Rows.Count - 1
            ' The prefix test compares text: a period row for account 1122 is kept when
            ' dt_CurrentT holds 1122 or 112201, and one for 2241 is dropped when no dt_CurrentT
            ' account starts with 2241. Currency and dimensions play no part, and a short number
            ' such as 11 also matches 110 and 1122.
            Dim data = From bucket In dt_CurrentT Where bucket("FinItemNo").ToString.StartsWith(CStr(Val(dt_BalancePeriod.Rows(index)("FinItemNo").ToString)))
            ' A kept row is copied with its amounts re-read through Val and its text cells
            ' trimmed.
            If data.Count > 0 Then

                Dim NewRow As DataRow = dt_Balance_Resule.NewRow
                NewRow("FinItemNo") = Val(dt_BalancePeriod.Rows(index)("FinItemNo").ToString)
                NewRow("FinItemName") = Trim(dt_BalancePeriod.Rows(index)("FinItemName").ToString)
                ' FinItemLevel is the account master's level text, which the level filter and the
                ' subtotal filters compare later.
                NewRow("FinItemLevel") = Trim(dt_BalancePeriod.Rows(index)("FinItemLevel").ToString)
                NewRow("Currency") = Trim(dt_BalancePeriod.Rows(index)("Currency").ToString)

                If lcurr = 0 Then
                    ' These cells were zeroed when dt_BalancePeriod was built, and the total rows
                    ' carry zeros too, so original-currency amounts reach the result only through
                    ' lrecordT rows.
                    NewRow("Initial_Debit_CUR") = Val(dt_BalancePeriod.Rows(index)("Initial_Debit_CUR").ToString)
                    NewRow("Initial_Credit_CUR") = Val(dt_BalancePeriod.Rows(index)("Initial_Credit_CUR").ToString)
                    NewRow("Current_Debit_CUR") = Val(dt_BalancePeriod.Rows(index)("Current_Debit_CUR").ToString)
                    NewRow("Current_Credit_CUR") = Val(dt_BalancePeriod.Rows(index)("Current_Credit_CUR").ToString)
                    NewRow("Final_Debit_CUR") = Val(dt_BalancePeriod.Rows(index)("Final_Debit_CUR").ToString)
                    NewRow("Final_Credit_CUR") = Val(dt_BalancePeriod.Rows(index)("Final_Credit_CUR").ToString)
                End If

                ' Local amounts and both final sides are copied, not recomputed, so the netting
                ' done when dt_BalancePeriod was built is kept.
                NewRow("Initial_Debit_BEN") = Val(dt_BalancePeriod.Rows(index)("Initial_Debit_BEN").ToString)
                NewRow("Initial_Credit_BEN") = Val(dt_BalancePeriod.Rows(index)("Initial_Credit_BEN").ToString)
                NewRow("Current_Debit_BEN") = Val(dt_BalancePeriod.Rows(index)("Current_Debit_BEN").ToString)
                NewRow("Current_Credit_BEN") = Val(dt_BalancePeriod.Rows(index)("Current_Credit_BEN").ToString)
                NewRow("Final_Debit_BEN") = Val(dt_BalancePeriod.Rows(index)("Final_Debit_BEN").ToString)
                NewRow("Final_Credit_BEN") = Val(dt_BalancePeriod.Rows(index)("Final_Credit_BEN").ToString)
                ' The dimension columns here already hold names resolved in the passes above, so
                ' they are copied and trimmed, not looked up again.
                If lDetail = 1 Then
                    If lDepartment = 1 Then
                        NewRow("VouDepartment") = Trim(dt_BalancePeriod.Rows(index)("VouDepartment").ToString)
                    End If
                    If lSession = 1 Then
                        NewRow("VouSession") = Trim(dt_BalancePeriod.Rows(index)("VouSession").ToString)
                    End If
                    If lUser = 1 Then
                        NewRow("VouUser") = Trim(dt_BalancePeriod.Rows(index)("VouUser").ToString)
                    End If
                    If lCostCenter = 1 Then
                        NewRow("VouCostObject") = Trim(dt_BalancePeriod.Rows(index)("VouCostObject").ToString)
                    End If
                    If lOjbect = 1 Then
                        NewRow("VouObject") = Trim(dt_BalancePeriod.Rows(index)("VouObject").ToString)
                    End If
                    If FinItemProjectType = 1 Then
                        NewRow("VouProject") = Trim(dt_BalancePeriod.Rows(index)("VouProject").ToString)
                    End If
                End If

                ' Period rows enter the result before any total row, so the merge below can find
                ' them.
                dt_Balance_Resule.Rows.Add(NewRow)

            End If

        Next

        For index As Integer = 0 To dt_BalanceTotal.Rows.Count - 1
            ' Total rows pass the same prefix test against dt_CurrentT before any merge is tried.
            Dim data = From bucket In dt_CurrentT Where bucket("FinItemNo").ToString.StartsWith(CStr(Val(dt_BalanceTotal.Rows(index)("FinItemNo").ToString)))
            ' Total rows follow the same rule as period rows: roll-ups with no account of
            ' dt_CurrentT under them are skipped.
            If data.Count > 0 Then

                ' Total amounts are added into the result row with the same account and breakdown.
                ' If there is no such row yet, the total row is added as its own row.
                Dim dataResult = From bucket In dt_Balance_Resule Where SameBalanceKey(bucket, dt_BalanceTotal.Rows(index))
                ' At this point dt_Balance_Resule holds only the kept period rows and the total
                ' rows already added by this loop, so a total row merges into one of those;
                ' lrecordT and dt_CurrentT rows are appended later and never receive totals. Only
                ' the first matching row is updated.
                If dataResult.Count > 0 Then
                    If lcurr = 0 Then
                        ' The columns hold text, so each stored value is read back and added as a
                        ' number before being stored again. A period Initial_Debit_CUR of 100 plus
                        ' a total of 40 gives 140.
                        dataResult.First().Item("Initial_Debit_CUR") = dataResult.First().Item("Initial_Debit_CUR") + Val(dt_BalanceTotal.Rows(index)("Initial_Debit_CUR").ToString)
                        dataResult.First().Item("Initial_Credit_CUR") = dataResult.First().Item("Initial_Credit_CUR") + Val(dt_BalanceTotal.Rows(index)("Initial_Credit_CUR").ToString)
                        dataResult.First().Item("Current_Debit_CUR") = dataResult.First().Item("Current_Debit_CUR") + Val(dt_BalanceTotal.Rows(index)("Current_Debit_CUR").ToString)
                        dataResult.First().Item("Current_Credit_CUR") = dataResult.First().Item("Current_Credit_CUR") + Val(dt_BalanceTotal.Rows(index)("Current_Credit_CUR").ToString)
                        dataResult.First().Item("Final_Debit_CUR") = dataResult.First().Item("Final_Debit_CUR") + Val(dt_BalanceTotal.Rows(index)("Final_Debit_CUR").ToString)
                        dataResult.First().Item("Final_Credit_CUR") = dataResult.First().Item("Final_Credit_CUR") + Val(dt_BalanceTotal.Rows(index)("Final_Credit_CUR").ToString)
                    End If
                    ' Each First() reruns the query, but adding amounts changes no key column, so
                    ' every line updates the same row. Final sides are added as stored, not netted
                    ' again, so a period final debit of 500 and a total final credit of 80 leave
                    ' 500 debit and 80 credit.
                    dataResult.First().Item("Initial_Debit_BEN") = dataResult.First().Item("Initial_Debit_BEN") + Val(dt_BalanceTotal.Rows(index)("Initial_Debit_BEN").ToString)
                    dataResult.First().Item("Initial_Credit_BEN") = dataResult.First().Item("Initial_Credit_BEN") + Val(dt_BalanceTotal.Rows(index)("Initial_Credit_BEN").ToString)
                    dataResult.First().Item("Current_Debit_BEN") = dataResult.First().Item("Current_Debit_BEN") + Val(dt_BalanceTotal.Rows(index)("Current_Debit_BEN").ToString)
                    dataResult.First().Item("Current_Credit_BEN") = dataResult.First().Item("Current_Credit_BEN") + Val(dt_BalanceTotal.Rows(index)("Current_Credit_BEN").ToString)
                    dataResult.First().Item("Final_Debit_BEN") = dataResult.First().Item("Final_Debit_BEN") + Val(dt_BalanceTotal.Rows(index)("Final_Debit_BEN").ToString)
                    dataResult.First().Item("Final_Credit_BEN") = dataResult.First().Item("Final_Credit_BEN") + Val(dt_BalanceTotal.Rows(index)("Final_Credit_BEN").ToString)
                Else

                    ' A total row with no partner becomes a result row of its own, and a later
                    ' total row with the same key merges into it.
                    Dim NewRow As DataRow = dt_Balance_Resule.NewRow
                    NewRow("FinItemNo") = Val(dt_BalanceTotal.Rows(index)("FinItemNo").ToString)
                    NewRow("FinItemName") = Trim(dt_BalanceTotal.Rows(index)("FinItemName").ToString)
                    NewRow("FinItemLevel") = Trim(dt_BalanceTotal.Rows(index)("FinItemLevel").ToString)
                    NewRow("Currency") = Trim(dt_BalanceTotal.Rows(index)("Currency").ToString)

                    If lcurr = 0 Then
                        NewRow("Initial_Debit_CUR") = Val(dt_BalanceTotal.Rows(index)("Initial_Debit_CUR").ToString)
                        NewRow("Initial_Credit_CUR") = Val(dt_BalanceTotal.Rows(index)("Initial_Credit_CUR").ToString)
                        NewRow("Current_Debit_CUR") = Val(dt_BalanceTotal.Rows(index)("Current_Debit_CUR").ToString)
                        NewRow("Current_Credit_CUR") = Val(dt_BalanceTotal.Rows(index)("Current_Credit_CUR").ToString)
                        NewRow("Final_Debit_CUR") = Val(dt_BalanceTotal.Rows(index)("Final_Debit_CUR").ToString)
                        NewRow("Final_Credit_CUR") = Val(dt_BalanceTotal.Rows(index)("Final_Credit_CUR").ToString)
                    End If

                    NewRow("Initial_Debit_BEN") = Val(dt_BalanceTotal.Rows(index)("Initial_Debit_BEN").ToString)
                    NewRow("Initial_Credit_BEN") = Val(dt_BalanceTotal.Rows(index)("Initial_Credit_BEN").ToString)
                    NewRow("Current_Debit_BEN") = Val(dt_BalanceTotal.Rows(index)("Current_Debit_BEN").ToString)
                    NewRow("Current_Credit_BEN") = Val(dt_BalanceTotal.Rows(index)("Current_Credit_BEN").ToString)
                    NewRow("Final_Debit_BEN") = Val(dt_BalanceTotal.Rows(index)("Final_Debit_BEN").ToString)
                    NewRow("Final_Credit_BEN") = Val(dt_BalanceTotal.Rows(index)("Final_Credit_BEN").ToString)
                    If lDetail = 1 Then
                        If lDepartment = 1 Then
                            NewRow("VouDepartment") = Trim(dt_BalanceTotal.Rows(index)("VouDepartment").ToString)
                        End If
                        If lSession = 1 Then
                            NewRow("VouSession") = Trim(dt_BalanceTotal.Rows(index)("VouSession").ToString)
                        End If
                        If lUser = 1 Then
                            NewRow("VouUser") = Trim(dt_BalanceTotal.Rows(index)("VouUser").ToString)
                        End If
                        If lCostCenter = 1 Then
                            NewRow("VouCostObject") = Trim(dt_BalanceTotal.Rows(index)("VouCostObject").ToString)
                        End If
                        If lOjbect = 1 Then
                            NewRow("VouObject") = Trim(dt_BalanceTotal.Rows(index)("VouObject").ToString)
                        End If
                        If FinItemProjectType = 1 Then
                            NewRow("VouProject") = Trim(dt_BalanceTotal.Rows(index)("VouProject").ToString)
                        End If
                    End If

                    dt_Balance_Resule.Rows.Add(NewRow)

                End If
            End If

        Next


        ' These rows are appended after the period and total rows have been merged. They never
        ' take part in that summation, and each one stays a separate row of the report.
        If lrecordT.Rows.Count > 0 Then
            For index = 0 To lrecordT.Rows.Count - 1
                Dim r As DataRow = lrecordT.Rows(index)
                Dim conv As DataRow = dt_Balance_Resule.NewRow
                ' Values are copied cell by cell because a DataRow that belongs to one table
                ' cannot be added to another. Copying by index works only because lrecordT and
                ' dt_CurrentT were cloned from this table and still share its column order.
                For c As Integer = 0 To r.Table.Columns.Count - 1
                    conv.Item(c) = r.Item(c)
                Next
                ' An lrecordT row and a result row of the same account stay two separate rows;
                ' nothing is merged in this loop.
                dt_Balance_Resule.Rows.Add(conv)
            Next
        End If


        ' dt_CurrentT rows come after the original-currency rows. Until the sort below, the result
        ' lists merged period and total rows, then lrecordT rows, then dt_CurrentT rows.
        If dt_CurrentT.Rows.Count > 0 Then
            For index = 0 To dt_CurrentT.Rows.Count - 1
                Dim r As DataRow = dt_CurrentT.Rows(index)
                Dim conv As DataRow = dt_Balance_Resule.NewRow
                For c As Integer = 0 To r.Table.Columns.Count - 1
                    conv.Item(c) = r.Item(c)
                Next
                ' dt_CurrentT rows are added the same way, so a detail account can appear both as
                ' a kept roll-up row of the period source and as a dt_CurrentT row.
                dt_Balance_Resule.Rows.Add(conv)
            Next
        End If

        ' A value of 0 or less skips the level filter and keeps every row.
        If lStartFinItemLevel > 0 Then

            ' FinItemLevel holds the level number followed by the same suffix used in this filter,
            ' and the comparison is textual. With lStartFinItemLevel = 2, rows whose level text
            ' starts with 1 or 2 pass and those starting with 3 do not.
            dt_Balance_Resule.DefaultView.RowFilter = "  FinItemLevel<='" & lStartFinItemLevel & "级科目' "
            ' ToTable returns a new table holding only the filtered rows. From here
            ' dt_Balance_Resule refers to that table, and later filters act on its own view.
            dt_Balance_Resule = dt_Balance_Resule.DefaultView.ToTable

        End If

        ' The copy keeps every row. The filters below act on dt_Balance_Resule's view only to pick
        ' the level-one rows that feed each subtotal, and the subtotal rows are added to the copy.
        ' Subtotals are built only when strSQLFinfee is empty or all spaces. Accounts whose number
        ' starts with 4 get no subtotal.
        Dim dt_BalanceTotal_FinItem As DataTable = dt_Balance_Resule.Copy
        ' Reused by each of the four class filters; each assignment below replaces it with a fresh
        ' table of the rows that filter selects.
        Dim dt_FinItemStatistic As DataTable
        ' Trim turns Nothing into an empty string, so a Nothing strSQLFinfee also builds the
        ' subtotals.
        If Trim(strSQLFinfee) = "" Then
            ' The asset and liability subtotals leave out level-one accounts whose name contains
            ' the marker text in this filter. The equity and profit-and-loss subtotals apply no
            ' such exclusion.
            dt_Balance_Resule.DefaultView.RowFilter = " FinItemNo like '1%' and  FinItemLevel='1级科目'  and FinItemName not like '%拟内部%' and Currency='本位币'"
            dt_FinItemStatistic = New DataTable
            dt_FinItemStatistic = dt_Balance_Resule.DefaultView.ToTable
            ' No level-one rows for a class means no subtotal row for it.
            If dt_FinItemStatistic.Rows.Count > 0 Then
                Dim NewRow As DataRow = dt_BalanceTotal_FinItem.NewRow
                ' Original-currency sums are taken only when those columns exist. Otherwise the
                ' subtotal row carries local-currency amounts only.
                If lcurr = 0 Then
                    ' The rows are cast to DataRow so the Sum calls can read cells by name; each
                    ' Sum walks the rows again.
                    Dim sum = From row In (dt_FinItemStatistic.Rows) Select DirectCast(row, DataRow)
                    ' Each Sum adds Val of the cell text, so the anonymous type holds Doubles,
                    ' which are written back into the text columns.
                    Dim t = New With {.Initial_Debit_CUR = sum.Sum(Function(r) Val(r("Initial_Debit_CUR"))), .Initial_Credit_CUR = sum.Sum(Function(r) Val(r("Initial_Credit_CUR"))), .Current_Debit_CUR = sum.Sum(Function(r) Val(r("Current_Debit_CUR"))), .Current_Credit_CUR = sum.Sum(Function(r) Val(r("Current_Credit_CUR"))), .Final_Debit_CUR = sum.Sum(Function(r) Val(r("Final_Debit_CUR"))), .Final_Credit_CUR = sum.Sum(Function(r) Val(r("Final_Credit_CUR")))}
                    NewRow("Initial_Debit_CUR") = t.Initial_Debit_CUR
                    NewRow("Initial_Credit_CUR") = t.Initial_Credit_CUR
                    NewRow("Current_Debit_CUR") = t.Current_Debit_CUR
                    NewRow("Current_Credit_CUR") = t.Current_Credit_CUR
                    NewRow("Final_Debit_CUR") = t.Final_Debit_CUR
                    NewRow("Final_Credit_CUR") = t.Final_Credit_CUR
                End If

                ' Debit and credit are summed separately and never netted. Two level-one asset
                ' rows with Final_Debit_BEN 300 and 200 and Final_Credit_BEN 0 and 50 give a
                ' subtotal of 500 debit and 50 credit. Val reads an empty cell as 0.
                Dim sum2 = From row In (dt_FinItemStatistic.Rows) Select DirectCast(row, DataRow)
                ' The six local sums are taken in every mode, not only when the _CUR columns
                ' exist.
                Dim t2 = New With {.Initial_Debit_BEN = sum2.Sum(Function(r) Val(r("Initial_Debit_BEN"))), .Initial_Credit_BEN = sum2.Sum(Function(r) Val(r("Initial_Credit_BEN"))), .Current_Debit_BEN = sum2.Sum(Function(r) Val(r("Current_Debit_BEN"))), .Current_Credit_BEN = sum2.Sum(Function(r) Val(r("Current_Credit_BEN"))), .Final_Debit_BEN = sum2.Sum(Function(r) Val(r("Final_Debit_BEN"))), .Final_Credit_BEN = sum2.Sum(Function(r) Val(r("Final_Credit_BEN")))}
                ' The subtotal row is filled by column position, so index 0 is FinItemLevel and
                ' index 1 is FinItemNo, in the order the columns were added at the top. The label
                ' goes into FinItemLevel, which the last loop checks to recognise subtotal rows.
                ' The code 199999 goes into FinItemNo only so the text sort places this row after
                ' every account starting with 1 and before those starting with 2. Reordering the
                ' first four columns would put the label and code in the wrong places. Name and
                ' currency are blank, and no dimension column is set on a subtotal row.
                NewRow(0) = "资产小计"
                NewRow(1) = "199999"
                NewRow(2) = ""
                NewRow(3) = ""


                ' Only the _BEN cells are written from t2; in the original-currency mode the _CUR
                ' cells already hold the sums set above.
                NewRow("Initial_Debit_BEN") = t2.Initial_Debit_BEN
                NewRow("Initial_Credit_BEN") = t2.Initial_Credit_BEN
                NewRow("Current_Debit_BEN") = t2.Current_Debit_BEN
                NewRow("Current_Credit_BEN") = t2.Current_Credit_BEN
                NewRow("Final_Debit_BEN") = t2.Final_Debit_BEN
                NewRow("Final_Credit_BEN") = t2.Final_Credit_BEN
                ' The subtotal goes into the copy, not dt_Balance_Resule, so the later class
                ' filters on dt_Balance_Resule's view never see it and no subtotal is summed into
                ' another.
                dt_BalanceTotal_FinItem.Rows.Add(NewRow)

            End If
            ' Same as the asset subtotal, for account numbers starting with 2.
            dt_Balance_Resule.DefaultView.RowFilter = " FinItemNo like '2%' and  FinItemLevel='1级科目'  and FinItemName not like '%拟内部%'  and Currency='本位币'"

            dt_FinItemStatistic = New DataTable
            dt_FinItemStatistic = dt_Balance_Resule.DefaultView.ToTable
            If dt_FinItemStatistic.Rows.Count > 0 Then
                Dim NewRow As DataRow = dt_BalanceTotal_FinItem.NewRow
                If lcurr = 0 Then
                    Dim sum = From row In (dt_FinItemStatistic.Rows) Select DirectCast(row, DataRow)
                    Dim t = New With {.Initial_Debit_CUR = sum.Sum(Function(r) Val(r("Initial_Debit_CUR"))), .Initial_Credit_CUR = sum.Sum(Function(r) Val(r("Initial_Credit_CUR"))), .Current_Debit_CUR = sum.Sum(Function(r) Val(r("Current_Debit_CUR"))), .Current_Credit_CUR = sum.Sum(Function(r) Val(r("Current_Credit_CUR"))), .Final_Debit_CUR = sum.Sum(Function(r) Val(r("Final_Debit_CUR"))), .Final_Credit_CUR = sum.Sum(Function(r) Val(r("Final_Credit_CUR")))}
                    NewRow("Initial_Debit_CUR") = t.Initial_Debit_CUR
                    NewRow("Initial_Credit_CUR") = t.Initial_Credit_CUR
                    NewRow("Current_Debit_CUR") = t.Current_Debit_CUR
                    NewRow("Current_Credit_CUR") = t.Current_Credit_CUR
                    NewRow("Final_Debit_CUR") = t.Final_Debit_CUR
                    NewRow("Final_Credit_CUR") = t.Final_Credit_CUR
                End If
                Dim sum2 = From row In (dt_FinItemStatistic.Rows) Select DirectCast(row, DataRow)
                Dim t2 = New With {.Initial_Debit_BEN = sum2.Sum(Function(r) Val(r("Initial_Debit_BEN"))), .Initial_Credit_BEN = sum2.Sum(Function(r) Val(r("Initial_Credit_BEN"))), .Current_Debit_BEN = sum2.Sum(Function(r) Val(r("Current_Debit_BEN"))), .Current_Credit_BEN = sum2.Sum(Function(r) Val(r("Current_Credit_BEN"))), .Final_Debit_BEN = sum2.Sum(Function(r) Val(r("Final_Debit_BEN"))), .Final_Credit_BEN = sum2.Sum(Function(r) Val(r("Final_Credit_BEN")))}
                ' 299999 places the liability subtotal after every account starting with 2 and
                ' before those starting with 3.
                NewRow(0) = "负债小计"
                NewRow(1) = "299999"
                NewRow(2) = ""
                NewRow(3) = ""


                NewRow("Initial_Debit_BEN") = t2.Initial_Debit_BEN
                NewRow("Initial_Credit_BEN") = t2.Initial_Credit_BEN
                NewRow("Current_Debit_BEN") = t2.Current_Debit_BEN
                NewRow("Current_Credit_BEN") = t2.Current_Credit_BEN
                NewRow("Final_Debit_BEN") = t2.Final_Debit_BEN
                NewRow("Final_Credit_BEN") = t2.Final_Credit_BEN
                dt_BalanceTotal_FinItem.Rows.Add(NewRow)

            End If
            ' Equity subtotal for account numbers starting with 3, with no name exclusion.
            dt_Balance_Resule.DefaultView.RowFilter = " FinItemNo like '3%' and  FinItemLevel='1级科目'  and Currency='本位币'"
            dt_FinItemStatistic = New DataTable
            dt_FinItemStatistic = dt_Balance_Resule.DefaultView.ToTable

            If dt_FinItemStatistic.Rows.Count > 0 Then
                Dim NewRow As DataRow = dt_BalanceTotal_FinItem.NewRow
                If lcurr = 0 Then
                    Dim sum = From row In (dt_FinItemStatistic.Rows) Select DirectCast(row, DataRow)
                    Dim t = New With {.Initial_Debit_CUR = sum.Sum(Function(r) Val(r("Initial_Debit_CUR"))), .Initial_Credit_CUR = sum.Sum(Function(r) Val(r("Initial_Credit_CUR"))), .Current_Debit_CUR = sum.Sum(Function(r) Val(r("Current_Debit_CUR"))), .Current_Credit_CUR = sum.Sum(Function(r) Val(r("Current_Credit_CUR"))), .Final_Debit_CUR = sum.Sum(Function(r) Val(r("Final_Debit_CUR"))), .Final_Credit_CUR = sum.Sum(Function(r) Val(r("Final_Credit_CUR")))}
                    NewRow("Initial_Debit_CUR") = t.Initial_Debit_CUR
                    NewRow("Initial_Credit_CUR") = t.Initial_Credit_CUR
                    NewRow("Current_Debit_CUR") = t.Current_Debit_CUR
                    NewRow("Current_Credit_CUR") = t.Current_Credit_CUR
                    NewRow("Final_Debit_CUR") = t.Final_Debit_CUR
                    NewRow("Final_Credit_CUR") = t.Final_Credit_CUR
                End If

                Dim sum2 = From row In (dt_FinItemStatistic.Rows) Select DirectCast(row, DataRow)
                Dim t2 = New With {.Initial_Debit_BEN = sum2.Sum(Function(r) Val(r("Initial_Debit_BEN"))), .Initial_Credit_BEN = sum2.Sum(Function(r) Val(r("Initial_Credit_BEN"))), .Current_Debit_BEN = sum2.Sum(Function(r) Val(r("Current_Debit_BEN"))), .Current_Credit_BEN = sum2.Sum(Function(r) Val(r("Current_Credit_BEN"))), .Final_Debit_BEN = sum2.Sum(Function(r) Val(r("Final_Debit_BEN"))), .Final_Credit_BEN = sum2.Sum(Function(r) Val(r("Final_Credit_BEN")))}
                ' 399999 places the equity subtotal after accounts starting with 3 and before
                ' those starting with 4, which get no subtotal of their own.
                NewRow(0) = "所有者权益小计"
                NewRow(1) = "399999"
                NewRow(2) = ""
                NewRow(3) = ""


                NewRow("Initial_Debit_BEN") = t2.Initial_Debit_BEN
                NewRow("Initial_Credit_BEN") = t2.Initial_Credit_BEN
                NewRow("Current_Debit_BEN") = t2.Current_Debit_BEN
                NewRow("Current_Credit_BEN") = t2.Current_Credit_BEN
                NewRow("Final_Debit_BEN") = t2.Final_Debit_BEN
                NewRow("Final_Credit_BEN") = t2.Final_Credit_BEN
                dt_BalanceTotal_FinItem.Rows.Add(NewRow)

            End If


            ' Profit-and-loss subtotal for account numbers starting with 5, with no name
            ' exclusion. Its sort code 599999 places it after every account starting with 5.
            dt_Balance_Resule.DefaultView.RowFilter = " FinItemNo like '5%' and  FinItemLevel='1级科目'  and Currency='本位币'"

            dt_FinItemStatistic = New DataTable
            dt_FinItemStatistic = dt_Balance_Resule.DefaultView.ToTable
            If dt_FinItemStatistic.Rows.Count > 0 Then
                Dim NewRow As DataRow = dt_BalanceTotal_FinItem.NewRow
                If lcurr = 0 Then
                    Dim sum = From row In (dt_FinItemStatistic.Rows) Select DirectCast(row, DataRow)
                    Dim t = New With {.Initial_Debit_CUR = sum.Sum(Function(r) Val(r("Initial_Debit_CUR"))), .Initial_Credit_CUR = sum.Sum(Function(r) Val(r("Initial_Credit_CUR"))), .Current_Debit_CUR = sum.Sum(Function(r) Val(r("Current_Debit_CUR"))), .Current_Credit_CUR = sum.Sum(Function(r) Val(r("Current_Credit_CUR"))), .Final_Debit_CUR = sum.Sum(Function(r) Val(r("Final_Debit_CUR"))), .Final_Credit_CUR = sum.Sum(Function(r) Val(r("Final_Credit_CUR")))}
                    NewRow("Initial_Debit_CUR") = t.Initial_Debit_CUR
                    NewRow("Initial_Credit_CUR") = t.Initial_Credit_CUR
                    NewRow("Current_Debit_CUR") = t.Current_Debit_CUR
                    NewRow("Current_Credit_CUR") = t.Current_Credit_CUR
                    NewRow("Final_Debit_CUR") = t.Final_Debit_CUR
                    NewRow("Final_Credit_CUR") = t.Final_Credit_CUR
                End If

                Dim sum2 = From row In (dt_FinItemStatistic.Rows) Select DirectCast(row, DataRow)
                Dim t2 = New With {.Initial_Debit_BEN = sum2.Sum(Function(r) Val(r("Initial_Debit_BEN"))), .Initial_Credit_BEN = sum2.Sum(Function(r) Val(r("Initial_Credit_BEN"))), .Current_Debit_BEN = sum2.Sum(Function(r) Val(r("Current_Debit_BEN"))), .Current_Credit_BEN = sum2.Sum(Function(r) Val(r("Current_Credit_BEN"))), .Final_Debit_BEN = sum2.Sum(Function(r) Val(r("Final_Debit_BEN"))), .Final_Credit_BEN = sum2.Sum(Function(r) Val(r("Final_Credit_BEN")))}
                NewRow(0) = "损益小计"
                NewRow(1) = "599999"
                NewRow(2) = ""
                NewRow(3) = ""


                NewRow("Initial_Debit_BEN") = t2.Initial_Debit_BEN
                NewRow("Initial_Credit_BEN") = t2.Initial_Credit_BEN
                NewRow("Current_Debit_BEN") = t2.Current_Debit_BEN
                NewRow("Current_Credit_BEN") = t2.Current_Credit_BEN
                NewRow("Final_Debit_BEN") = t2.Final_Debit_BEN
                NewRow("Final_Credit_BEN") = t2.Final_Credit_BEN
                ' dt_Balance_Resule's view keeps the last row filter, but only the copy is used
                ' from here on.
                dt_BalanceTotal_FinItem.Rows.Add(NewRow)

            End If


        End If
        ' FinItemNo is a text column, so rows sort character by character, not by numeric value.
        ' For example 1002, 1122, 199999 and 2001 come out in that order, which puts each subtotal
        ' at the end of its class. The sort also runs when no subtotals were added.
        dt_BalanceTotal_FinItem.DefaultView.Sort = "FinItemNo "
        ' The sorted view is turned into a new table, which becomes the report from here on.
        dt_Balance_Resule = dt_BalanceTotal_FinItem.DefaultView.ToTable

        ' Any lISZReo other than 1 keeps rows whose final amounts are zero.
        If lISZReo = 1 Then
            ' Amount columns hold text, so this zero test compares strings against '0'. It has to
            ' run before the formatting loop below, because after formatting a zero reads 0.00 and
            ' no longer equals '0'. A row stays if either final local-currency amount differs from
            ' '0', and subtotal rows are tested like any other row.
            dt_Balance_Resule.DefaultView.RowFilter = " Final_Debit_BEN<>'0' or  Final_Credit_BEN<>'0' "
            dt_Balance_Resule = dt_Balance_Resule.DefaultView.ToTable
        End If


        ' Runs over every row left after the sort and the zero filter; from here the table is only
        ' reformatted, not reordered or filtered.
        For index As Integer = 0 To dt_Balance_Resule.Rows.Count - 1
            ' Subtotal rows are recognised by their label in FinItemLevel, not by code. The sort
            ' code is cleared only now, after sorting and filtering, because its sole use is to
            ' position the row.
            If dt_Balance_Resule.Rows(index)("FinItemLevel").ToString = "资产小计" Or dt_Balance_Resule.Rows(index)("FinItemLevel").ToString = "负债小计" Or dt_Balance_Resule.Rows(index)("FinItemLevel").ToString = "所有者权益小计" Or dt_Balance_Resule.Rows(index)("FinItemLevel").ToString = "损益小计" Then
                ' FinItemNo becomes empty on subtotal rows, so the returned report shows the label
                ' and no account code for them.
                dt_Balance_Resule.Rows(index)("FinItemNo") = ""
            End If

            ' The _CUR cells exist only in this mode, so they are formatted only inside this test.
            If lcurr = 0 Then
                ' From here on the amounts are display text with group separators; for example
                ' 1234567.5 becomes 1,234,567.50. Val stops at the first comma and would read that
                ' as 1. Any arithmetic or filtering on amounts therefore has to happen before this
                ' loop.
                dt_Balance_Resule.Rows(index)("Initial_Debit_CUR") = Format(Val(dt_Balance_Resule.Rows(index)("Initial_Debit_CUR")), "#,##0.00")
                dt_Balance_Resule.Rows(index)("Initial_Credit_CUR") = Format(Val(dt_Balance_Resule.Rows(index)("Initial_Credit_CUR")), "#,##0.00")
                dt_Balance_Resule.Rows(index)("Current_Debit_CUR") = Format(Val(dt_Balance_Resule.Rows(index)("Current_Debit_CUR")), "#,##0.00")
                dt_Balance_Resule.Rows(index)("Current_Credit_CUR") = Format(Val(dt_Balance_Resule.Rows(index)("Current_Credit_CUR")), "#,##0.00")
                dt_Balance_Resule.Rows(index)("Final_Debit_CUR") = Format(Val(dt_Balance_Resule.Rows(index)("Final_Debit_CUR")), "#,##0.00")
                dt_Balance_Resule.Rows(index)("Final_Credit_CUR") = Format(Val(dt_Balance_Resule.Rows(index)("Final_Credit_CUR")), "#,##0.00")
            End If
            ' Format uses the current culture's separators, and a negative amount keeps its minus
            ' sign, so -1234.5 gives -1,234.50.
            dt_Balance_Resule.Rows(index)("Initial_Debit_BEN") = Format(Val(dt_Balance_Resule.Rows(index)("Initial_Debit_BEN")), "#,##0.00")
            dt_Balance_Resule.Rows(index)("Initial_Credit_BEN") = Format(Val(dt_Balance_Resule.Rows(index)("Initial_Credit_BEN")), "#,##0.00")
            dt_Balance_Resule.Rows(index)("Current_Debit_BEN") = Format(Val(dt_Balance_Resule.Rows(index)("Current_Debit_BEN")), "#,##0.00")
            dt_Balance_Resule.Rows(index)("Current_Credit_BEN") = Format(Val(dt_Balance_Resule.Rows(index)("Current_Credit_BEN")), "#,##0.00")
            dt_Balance_Resule.Rows(index)("Final_Debit_BEN") = Format(Val(dt_Balance_Resule.Rows(index)("Final_Debit_BEN")), "#,##0.00")
            dt_Balance_Resule.Rows(index)("Final_Credit_BEN") = Format(Val(dt_Balance_Resule.Rows(index)("Final_Credit_BEN")), "#,##0.00")

        Next


        ' The returned table is the one produced by the last ToTable, not the one created at the
        ' start of the method.
        Return dt_Balance_Resule

    End Function


    ''' <summary>True when two balance source rows are of the same account, currency and the dimensions the source carries.</summary>
    Private Function SameBalanceKey(rowA As DataRow, rowB As DataRow) As Boolean
        ' Only columns present in rowA's table are compared, and rowB is read by the same names,
        ' so both rows need those columns; in every call here they share a table or a cloned
        ' schema. A table without dimension columns pairs rows by account and currency alone.
        For Each strColumn As String In {"FinItemNo", "Currency", "VouDepartment", "VouSession", "VouUser", "VouCostObject", "VouObject", "VouProject"}
            ' Each value is passed through G_objService.SB_MyTrim before the text comparison, and
            ' the first differing column ends the test.
            If rowA.Table.Columns.Contains(strColumn) AndAlso G_objService.SB_MyTrim(rowA(strColumn)) <> G_objService.SB_MyTrim(rowB(strColumn)) Then Return False
        Next
        ' Every key column present in the table was equal.
        Return True
    End Function

End Class
