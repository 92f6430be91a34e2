' Builds the subject balance report as a DataTable by passing every filter string and option flag
' straight to _GETReport_BMS_SubjectBalance_Line. If building it throws, the error message is
' written to the debug log and the caller gets an empty table with the fixed 23-column layout
' instead of an exception. The two methods share no state; the fallback table is created fresh on
' each failure.
Partial Public Class FunReport

    ''' <summary>
    ''' All twelve arguments are forwarded unchanged and in the same order, so the period SQL
    ''' strings, the six bIsVou flags, the foreign-currency flag and the level range with expand
    ''' mode keep their meaning only if both signatures stay aligned.
    ''' </summary>
    Public Function GETReport_BMS_SubjectBalance(ByVal strAttSQL_Before As String, ByVal strAttSQL_Current As String, _
                                               ByVal bIsVouDepartment As Boolean, ByVal bIsVouSession As Boolean, ByVal bIsVouUser As Boolean, _
                                               ByVal bIsVouCostObject As Boolean, ByVal bIsVouObject As Boolean, ByVal bIsVouProject As Boolean, _
                                               ByVal bIsForeignCurrency As Boolean, _
                                               ByVal lStartLevel As Integer, ByVal lEndLevel As Integer, ByVal bIsExpand As Boolean) As DataTable
        Try
            Return _GETReport_BMS_SubjectBalance_Line(strAttSQL_Before, strAttSQL_Current, _
                                                  bIsVouDepartment, bIsVouSession, bIsVouUser, _
                                                  bIsVouCostObject, bIsVouObject, bIsVouProject, _
                                                  bIsForeignCurrency, lStartLevel, lEndLevel, bIsExpand)
        Catch objException As Exception
            ' Only the exception message is logged, with the public method's name as the tag; the
            ' stack trace is dropped.
            G_objService.Sys_WriteDebug("GETReport_BMS_SubjectBalance", objException.Message)
            ' Returns a table with the report's columns but no rows. The caller sees an empty
            ' report rather than an error.
            Return _GETReport_BMS_ShowDataStructure_SubjectBalance()
        End Try
    End Function

    ''' <summary>
    ''' The array bound 22 gives 23 slots, indices 0 through 22. Every slot is filled below, so
    ''' adding or removing a column means changing the bound as well.
    ''' </summary>
    Private Function _GETReport_BMS_ShowDataStructure_SubjectBalance() As DataTable
        Dim objTable As New DataTable
        Dim objColumnList(22) As DataColumn
        objColumnList(0) = New DataColumn With {.ColumnName = "FinItemLevel", .DataType = GetType(System.String), .DefaultValue = ""}
        objColumnList(1) = New DataColumn With {.ColumnName = "FinItemNo", .DataType = GetType(System.String), .DefaultValue = ""}
        objColumnList(2) = New DataColumn With {.ColumnName = "FinItemName", .DataType = GetType(System.String), .DefaultValue = ""}
        objColumnList(3) = New DataColumn With {.ColumnName = "DebitCreditFlag", .DataType = GetType(System.String), .DefaultValue = ""}
        objColumnList(4) = New DataColumn With {.ColumnName = "Currency", .DataType = GetType(System.String), .DefaultValue = ""}
        '原币
        objColumnList(5) = New DataColumn With {.ColumnName = "Original_Debit_Begin", .DataType = GetType(System.String), .DefaultValue = 0}
        objColumnList(6) = New DataColumn With {.ColumnName = "Original_Debit_Current", .DataType = GetType(System.String), .DefaultValue = 0}
        objColumnList(7) = New DataColumn With {.ColumnName = "Original_Debit_End", .DataType = GetType(System.String), .DefaultValue = 0}
        objColumnList(8) = New DataColumn With {.ColumnName = "Original_Credit_Begin", .DataType = GetType(System.String), .DefaultValue = 0}
        objColumnList(9) = New DataColumn With {.ColumnName = "Original_Credit_Current", .DataType = GetType(System.String), .DefaultValue = 0}
        objColumnList(10) = New DataColumn With {.ColumnName = "Original_Credit_End", .DataType = GetType(System.String), .DefaultValue = 0}
        '本位币
        objColumnList(11) = New DataColumn With {.ColumnName = "Local_Debit_Begin", .DataType = GetType(System.String), .DefaultValue = 0}
        objColumnList(12) = New DataColumn With {.ColumnName = "Local_Debit_Current", .DataType = GetType(System.String), .DefaultValue = 0}
        objColumnList(13) = New DataColumn With {.ColumnName = "Local_Debit_End", .DataType = GetType(System.String), .DefaultValue = 0}
        objColumnList(14) = New DataColumn With {.ColumnName = "Local_Credit_Begin", .DataType = GetType(System.String), .DefaultValue = 0}
        objColumnList(15) = New DataColumn With {.ColumnName = "Local_Credit_Current", .DataType = GetType(System.String), .DefaultValue = 0}
        objColumnList(16) = New DataColumn With {.ColumnName = "Local_Credit_End", .DataType = GetType(System.String), .DefaultValue = 0}
        '核算项
        objColumnList(17) = New DataColumn With {.ColumnName = "VouDepartment", .DataType = GetType(System.String), .DefaultValue = ""}
        objColumnList(18) = New DataColumn With {.ColumnName = "VouSession", .DataType = GetType(System.String), .DefaultValue = ""}
        objColumnList(19) = New DataColumn With {.ColumnName = "VouUser", .DataType = GetType(System.String), .DefaultValue = ""}
        objColumnList(20) = New DataColumn With {.ColumnName = "VouCostObject", .DataType = GetType(System.String), .DefaultValue = ""}
        objColumnList(21) = New DataColumn With {.ColumnName = "VouObject", .DataType = GetType(System.String), .DefaultValue = ""}
        objColumnList(22) = New DataColumn With {.ColumnName = "VouProject", .DataType = GetType(System.String), .DefaultValue = ""}

        ' AddRange keeps array order, so each column's ordinal matches its index above, for
        ' example VouProject at 22.
        objTable.Columns.AddRange(objColumnList)
        objTable.AcceptChanges()
        Return objTable
    End Function

End Class
