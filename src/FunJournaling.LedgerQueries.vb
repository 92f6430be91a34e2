Imports AWSysBase

Partial Public Class FunJournaling
    Inherits AWFMSMainBase.SvcHBill

#Region " Comment "
    Partial Friend NotInheritable Class LedgerLineQuery
        ''' <summary>
        ''' Must be a valid row index into objState.tabLines, which both predicates read.
        ''' </summary>
        Public lLine As Integer
        Public objState As LedgerQueryState

        ''' <summary>
        ''' True only when all nine keys match the row at lLine of objState.tabLines: text keys
        ''' trimmed, numeric keys through SB_MyVal. And does not short-circuit, so every column is
        ''' read, and a DBNull in any Field(Of Integer) column throws even after an earlier key has
        ''' already failed.
        ''' </summary>
        Friend Function IsLineOpening(q As DataRow) As Boolean
            Return CType(objState.objReport, SysBaseCargo).G_objService.SB_MyTrim(q.Field(Of String)("CloseFinItem")) = CType(objState.objReport, SysBaseCargo).G_objService.SB_MyTrim(objState.tabLines.Rows(lLine)("FinFeeTypeNo").ToString) _
                   And CType(objState.objReport, SysBaseCargo).G_objService.SB_MyVal(q.Field(Of Integer)("CloseFinItemDRType")) = CType(objState.objReport, SysBaseCargo).G_objService.SB_MyVal(objState.tabLines.Rows(lLine)("FinItemCDType").ToString) _
                   And CType(objState.objReport, SysBaseCargo).G_objService.SB_MyVal(q.Field(Of Integer)("CloseCurrency")) = CType(objState.objReport, SysBaseCargo).G_objService.SB_MyVal(objState.tabLines.Rows(lLine)("CurrencyType").ToString) _
                   And CType(objState.objReport, SysBaseCargo).G_objService.SB_MyTrim(q.Field(Of String)("CloseCostCenter")) = CType(objState.objReport, SysBaseCargo).G_objService.SB_MyTrim(objState.tabLines.Rows(lLine)("VouCostCenterNo").ToString) _
                       And CType(objState.objReport, SysBaseCargo).G_objService.SB_MyTrim(q.Field(Of String)("CloseObject")) = CType(objState.objReport, SysBaseCargo).G_objService.SB_MyTrim(objState.tabLines.Rows(lLine)("VouObjectNo").ToString) _
                       And CType(objState.objReport, SysBaseCargo).G_objService.SB_MyTrim(q.Field(Of String)("closeDepartment")) = CType(objState.objReport, SysBaseCargo).G_objService.SB_MyTrim(objState.tabLines.Rows(lLine)("VouDepartmentNo").ToString) _
                       And CType(objState.objReport, SysBaseCargo).G_objService.SB_MyTrim(q.Field(Of String)("CloseSession")) = CType(objState.objReport, SysBaseCargo).G_objService.SB_MyTrim(objState.tabLines.Rows(lLine)("VouSessionNo").ToString) _
                       And CType(objState.objReport, SysBaseCargo).G_objService.SB_MyTrim(q.Field(Of String)("CloseUser")) = CType(objState.objReport, SysBaseCargo).G_objService.SB_MyTrim(objState.tabLines.Rows(lLine)("VouUserNo").ToString) _
                 And CType(objState.objReport, SysBaseCargo).G_objService.SB_MyTrim(q.Field(Of Int32)("FinItemProjectType")) = CType(objState.objReport, SysBaseCargo).G_objService.SB_MyVal(objState.tabLines.Rows(lLine)("FinItemProjectType").ToString)
        End Function
        ''' <summary>
        ''' Trimmed code comparison, so rows differing only by surrounding spaces count as equal and
        ''' return False.
        ''' </summary>
        Friend Function IsCounterAccount(x As DataRow) As Boolean
            Return CType(objState.objReport, SysBaseCargo).G_objService.SB_MyTrim(x.Field(Of String)("FinFeeTypeN")) <> CType(objState.objReport, SysBaseCargo).G_objService.SB_MyTrim(objState.tabLines.Rows(lLine)("FinFeeTypeNo").ToString)
        End Function


    End Class
    Friend NotInheritable Class QueryAccountBalance
        Public OtherSubjects As String
        ''' <summary>
        ''' Copies only the text built so far, so the next instance keeps appending to it.
        ''' </summary>
        Public Sub New(Optional arg0 As QueryAccountBalance = Nothing)
            If arg0 IsNot Nothing Then OtherSubjects = arg0.OtherSubjects
        End Sub
        ''' <summary>
        ''' Appends with no separator. With OtherSubjects "F01(Fee)", code "F02" and name "Tax", it
        ''' becomes "F01(Fee)F02(Tax)".
        ''' </summary>
        Friend Sub getOtherSubjects(orow As DataRow)
            OtherSubjects = OtherSubjects & orow("FinFeeTypeN").ToString & "(" & orow("FeeTypeNam").ToString & ")"
        End Sub
    End Class
    Friend NotInheritable Class MonthOpeningQuery
        Public lMonth As Integer
        Public objState As LedgerQueryState
        ''' <summary>
        ''' Only the index is copied. objState stays Nothing until assigned, and IsMonthOpening needs it.
        ''' </summary>
        Public Sub New(arg0 As MonthOpeningQuery)
            If arg0 IsNot Nothing Then lMonth = arg0.lMonth
        End Sub
        ''' <summary>
        ''' Matches on three keys: b1 against a1 of row lMonth in objState.tabMonths, plus side and currency.
        ''' </summary>
        Friend Function IsMonthOpening(q As DataRow) As Boolean

            Return _
                    CType(objState.objReport, SysBaseCargo).G_objService.SB_MyTrim(q.Field(Of String)("b1")) = CType(objState.objReport, SysBaseCargo).G_objService.SB_MyTrim(objState.tabMonths.Rows(lMonth)("a1").ToString) _
                                       And CType(objState.objReport, SysBaseCargo).G_objService.SB_MyVal(q.Field(Of Integer)("CloseFinItemDRType")) = CType(objState.objReport, SysBaseCargo).G_objService.SB_MyVal(objState.tabMonths.Rows(lMonth)("FinItemCDType").ToString) _
                                       And CType(objState.objReport, SysBaseCargo).G_objService.SB_MyVal(q.Field(Of Integer)("CloseCurrency")) = CType(objState.objReport, SysBaseCargo).G_objService.SB_MyVal(objState.tabMonths.Rows(lMonth)("CurrencyType").ToString)


        End Function
    End Class
    Friend NotInheritable Class CumulativeOpeningQuery
        Public lMonth As Integer
        Public objState As LedgerQueryState
        ''' <summary>
        ''' Only the index is copied. objState must be assigned before IsMonthOpening runs.
        ''' </summary>
        Public Sub New(arg0 As CumulativeOpeningQuery)
            If arg0 IsNot Nothing Then lMonth = arg0.lMonth
        End Sub
        Friend Function IsMonthOpening(r As DataRow) As Boolean

            Return _
                  CType(objState.objReport, SysBaseCargo).G_objService.SB_MyTrim(r.Field(Of String)("b1")) = CType(objState.objReport, SysBaseCargo).G_objService.SB_MyTrim(objState.tabMonths.Rows(lMonth)("a1").ToString) _
                                     And CType(objState.objReport, SysBaseCargo).G_objService.SB_MyVal(r.Field(Of Integer)("CloseFinItemDRType")) = CType(objState.objReport, SysBaseCargo).G_objService.SB_MyVal(objState.tabMonths.Rows(lMonth)("FinItemCDType").ToString) _
                                     And CType(objState.objReport, SysBaseCargo).G_objService.SB_MyVal(r.Field(Of Integer)("CloseCurrency")) = CType(objState.objReport, SysBaseCargo).G_objService.SB_MyVal(objState.tabMonths.Rows(lMonth)("CurrencyType").ToString)


        End Function
    End Class

#End Region

End Class
