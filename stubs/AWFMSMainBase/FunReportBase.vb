' Stand-ins for the maker's report base AWFMSMainBase.FunReportBase, with the PM_Retrieve* lookups
' that FunReport's budget fee-subject tree calls, and clsFinItemTreeEntityVou, one line of that
' tree. The lookups read the process's database: the budget lines of one book and period (table
' MTVoBudget), the accounts in use, constant names (SysConst) and the master names of given codes.
Imports AWSysBase

Namespace AWFMSMainBase

    Public Class FunReportBase

        ''' <summary>The constant groups of SysConst by their kind.</summary>
        Private Shared ReadOnly dicConstKind As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase) From {
            {"CurrencyType", 61}, {"FinItemProjectType", 7100213}}

        ''' <summary>The budget lines of a company, book, fiscal year and period.</summary>
        Protected Function PM_RetrieveMTVoBudget(iCoCode As String, iCoHold As String, iBCoCode As String, iBookCode As String,
                                                 iFiscal As String, iPrdSeq As String, iSeqScope As String) As DataTable
            Return SysServer.QueryTable("select * from MTVoBudget where CoCode=@p0 and CoHold=@p1 and BCoCode=@p2 and BookCode=@p3 and Fiscal=@p4 and PrdSeq=@p5 and SeqScope=@p6 order by MTVoBudgetID",
                                        {iCoCode, iCoHold, iBCoCode, iBookCode, iFiscal, iPrdSeq, iSeqScope})
        End Function

        ''' <summary>The accounts in use.</summary>
        Protected Function PM_RetrieveMTFinItemInUse(iCoHold As String, iBCoCode As String) As DataTable
            Return SysServer.QueryTable("select FinItemNo, FinItemNameC from MTFinItem where validflag=1", Nothing)
        End Function

        Protected Function PM_RetrieveSYCurrencys(iCoCode As String, strKind As String) As DataTable
            Return PM_RetrieveSYConsts(iCoCode, strKind)
        End Function

        ''' <summary>The values and names of a constant kind (CurrencyType, FinItemProjectType).</summary>
        Protected Function PM_RetrieveSYConsts(iCoCode As String, strKind As String) As DataTable
            Dim lConvertIdx As Integer = -1
            dicConstKind.TryGetValue(strKind, lConvertIdx)
            Return SysServer.QueryTable("select ConstValue, Language1 from SysConst where ConvertIdx=@p0 order by ConstValue", {lConvertIdx})
        End Function

        Protected Function PM_RetrieveMTDepartment(iCoCode As String, codes As IEnumerable(Of String)) As DataTable
            Return Masters("MTDepartment", "DepartmentNo", "DepartmentNameC", codes)
        End Function

        Protected Function PM_RetrieveMTSection(iCoCode As String, codes As IEnumerable(Of String)) As DataTable
            Return Masters("MTSection", "SectionNo", "SectionNameC", codes)
        End Function

        Protected Function PM_RetrieveMTEmployee(iCoCode As String, codes As IEnumerable(Of String)) As DataTable
            Return Masters("MTEmployee", "EmployeeNo", "EmployeeNameC", codes)
        End Function

        Protected Function PM_RetrieveMTProfitCenter(iCoCode As String, codes As IEnumerable(Of String)) As DataTable
            Return Masters("MTProfitCenter", "ProfitCenterNo", "ProfitCenterNameC", codes)
        End Function

        Protected Function PM_RetrieveMTObject(iCoCode As String, codes As IEnumerable(Of String)) As DataTable
            Return Masters("MTObject", "ObjectNo", "ObjectNameC", codes)
        End Function

        ''' <summary>The code and name of each master row whose code is listed.</summary>
        Private Shared Function Masters(strTable As String, strNo As String, strName As String, codes As IEnumerable(Of String)) As DataTable
            Dim values As Object() = codes.Distinct().Cast(Of Object)().ToArray()
            If values.Length = 0 Then Return SysServer.QueryTable("select " & strNo & ", " & strName & " from " & strTable & " where 1=0", Nothing)
            Return SysServer.QueryTable("select " & strNo & ", " & strName & " from " & strTable & " where " & strNo & " in (" &
                                        String.Join(",", values.Select(Function(v, i) "@p" & i)) & ")", values)
        End Function

    End Class

    ''' <summary>One budget line of the fee-subject tree, with its names.</summary>
    Public Class clsFinItemTreeEntityVou
        Public Property FinItemNo As String
        Public Property FinItemName As String
        Public Property VouFeeCDType As Double
        Public Property VouCherCode As String
        Public Property Currency As String
        Public Property VouDepartment As String
        Public Property VouSession As String
        Public Property VouUser As String
        Public Property VouCostObject As String
        Public Property VouObject As String
        Public Property VouProject As String
    End Class

End Namespace
