Imports AWSysBase

Partial Public Class FunJournaling
    Inherits AWFMSMainBase.SvcHBill

#Region " Comment "
    Partial Friend NotInheritable Class cz
        ''' <summary>
        ''' Must be a valid row index into aim.aig, which both predicates read.
        ''' </summary>
        Public ail As Integer
        Public aim As cy

        ''' <summary>
        ''' True only when all nine keys match the row at ail of aim.aig: text keys trimmed, numeric
        ''' keys through SB_MyVal. And does not short-circuit, so every column is read, and a DBNull
        ''' in any Field(Of Integer) column throws even after an earlier key has already failed.
        ''' </summary>
        Friend Function ain(q As DataRow) As Boolean
            Return CType(aim.aij, SysBaseCargo).G_objService.SB_MyTrim(q.Field(Of String)("CloseFinItem")) = CType(aim.aij, SysBaseCargo).G_objService.SB_MyTrim(aim.aig.Rows(ail)("FinFeeTypeNo").ToString) _
                   And CType(aim.aij, SysBaseCargo).G_objService.SB_MyVal(q.Field(Of Integer)("CloseFinItemDRType")) = CType(aim.aij, SysBaseCargo).G_objService.SB_MyVal(aim.aig.Rows(ail)("FinItemCDType").ToString) _
                   And CType(aim.aij, SysBaseCargo).G_objService.SB_MyVal(q.Field(Of Integer)("CloseCurrency")) = CType(aim.aij, SysBaseCargo).G_objService.SB_MyVal(aim.aig.Rows(ail)("CurrencyType").ToString) _
                   And CType(aim.aij, SysBaseCargo).G_objService.SB_MyTrim(q.Field(Of String)("CloseCostCenter")) = CType(aim.aij, SysBaseCargo).G_objService.SB_MyTrim(aim.aig.Rows(ail)("VouCostCenterNo").ToString) _
                       And CType(aim.aij, SysBaseCargo).G_objService.SB_MyTrim(q.Field(Of String)("CloseObject")) = CType(aim.aij, SysBaseCargo).G_objService.SB_MyTrim(aim.aig.Rows(ail)("VouObjectNo").ToString) _
                       And CType(aim.aij, SysBaseCargo).G_objService.SB_MyTrim(q.Field(Of String)("closeDepartment")) = CType(aim.aij, SysBaseCargo).G_objService.SB_MyTrim(aim.aig.Rows(ail)("VouDepartmentNo").ToString) _
                       And CType(aim.aij, SysBaseCargo).G_objService.SB_MyTrim(q.Field(Of String)("CloseSession")) = CType(aim.aij, SysBaseCargo).G_objService.SB_MyTrim(aim.aig.Rows(ail)("VouSessionNo").ToString) _
                       And CType(aim.aij, SysBaseCargo).G_objService.SB_MyTrim(q.Field(Of String)("CloseUser")) = CType(aim.aij, SysBaseCargo).G_objService.SB_MyTrim(aim.aig.Rows(ail)("VouUserNo").ToString) _
                 And CType(aim.aij, SysBaseCargo).G_objService.SB_MyTrim(q.Field(Of Int32)("FinItemProjectType")) = CType(aim.aij, SysBaseCargo).G_objService.SB_MyVal(aim.aig.Rows(ail)("FinItemProjectType").ToString)
        End Function
        ''' <summary>
        ''' Trimmed code comparison, so rows differing only by surrounding spaces count as equal and
        ''' return False.
        ''' </summary>
        Friend Function aio(x As DataRow) As Boolean
            Return CType(aim.aij, SysBaseCargo).G_objService.SB_MyTrim(x.Field(Of String)("FinFeeTypeN")) <> CType(aim.aij, SysBaseCargo).G_objService.SB_MyTrim(aim.aig.Rows(ail)("FinFeeTypeNo").ToString)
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
    Friend NotInheritable Class db
        Public air As Integer
        Public ais As cy
        ''' <summary>
        ''' Only the index is copied. ais stays Nothing until assigned, and ait needs it.
        ''' </summary>
        Public Sub New(arg0 As db)
            If arg0 IsNot Nothing Then air = arg0.air
        End Sub
        ''' <summary>
        ''' Matches on three keys: b1 against a1 of row air in ais.aih, plus side and currency.
        ''' </summary>
        Friend Function ait(q As DataRow) As Boolean

            Return _
                    CType(ais.aij, SysBaseCargo).G_objService.SB_MyTrim(q.Field(Of String)("b1")) = CType(ais.aij, SysBaseCargo).G_objService.SB_MyTrim(ais.aih.Rows(air)("a1").ToString) _
                                       And CType(ais.aij, SysBaseCargo).G_objService.SB_MyVal(q.Field(Of Integer)("CloseFinItemDRType")) = CType(ais.aij, SysBaseCargo).G_objService.SB_MyVal(ais.aih.Rows(air)("FinItemCDType").ToString) _
                                       And CType(ais.aij, SysBaseCargo).G_objService.SB_MyVal(q.Field(Of Integer)("CloseCurrency")) = CType(ais.aij, SysBaseCargo).G_objService.SB_MyVal(ais.aih.Rows(air)("CurrencyType").ToString)


        End Function
    End Class
    Friend NotInheritable Class dc
        Public aiu As Integer
        Public aiv As cy
        ''' <summary>
        ''' Only the index is copied. aiv must be assigned before aiw runs.
        ''' </summary>
        Public Sub New(arg0 As dc)
            If arg0 IsNot Nothing Then aiu = arg0.aiu
        End Sub
        Friend Function aiw(r As DataRow) As Boolean

            Return _
                  CType(aiv.aij, SysBaseCargo).G_objService.SB_MyTrim(r.Field(Of String)("b1")) = CType(aiv.aij, SysBaseCargo).G_objService.SB_MyTrim(aiv.aih.Rows(aiu)("a1").ToString) _
                                     And CType(aiv.aij, SysBaseCargo).G_objService.SB_MyVal(r.Field(Of Integer)("CloseFinItemDRType")) = CType(aiv.aij, SysBaseCargo).G_objService.SB_MyVal(aiv.aih.Rows(aiu)("FinItemCDType").ToString) _
                                     And CType(aiv.aij, SysBaseCargo).G_objService.SB_MyVal(r.Field(Of Integer)("CloseCurrency")) = CType(aiv.aij, SysBaseCargo).G_objService.SB_MyVal(aiv.aih.Rows(aiu)("CurrencyType").ToString)


        End Function
    End Class

#End Region

End Class
