Imports AWSysBase

Public Class FinVoucherFee
    Inherits AWFMSMainBase.FinVoucherFee
    ''' <summary>
    ''' Local error text; while it is Nothing or empty, ErrorMessage falls back to the base class's
    ''' message.
    ''' </summary>
    Private strErrorMsg As String
    Public ReadOnly Property ErrorMessage() As String
        Get
            ' A failure that the base class reports is in MyBase.ErrorMessage.
            Return If(String.IsNullOrEmpty(strErrorMsg), MyBase.ErrorMessage, strErrorMsg)
        End Get
    End Property

    ''' <summary>
    ''' 会计科目变化时的事件
    ''' </summary>
    Public Shared Function ChangeLoad(ByVal G_objService As AWSysBase.SysServer,
                                ByVal FinFeeTypeNo As String,
                                ByVal VouDepartmentNo As String,
                                ByVal VouSessionNo As String,
                                ByVal VouUserNo As String,
                                ByVal VouCostCenterNo As String,
                                ByVal VouObjectNo As String,
                                ByVal FinItemProjectType As Integer,
                                Optional ByRef strErrorMsg As String = "") As Boolean
        Dim SqlStr As String

        '查询条件
        SqlStr = " Select  * from MTFinItem where validflag=1 and FinItemNo='" & Replace(FinFeeTypeNo, "'", "''") & "'"

        Dim tblItem As DataTable = G_objService.DB_ExecSelectSQLTable(SqlStr)
        ' Accounts that are unknown or not marked validflag=1 are not checked and pass.
        If tblItem Is Nothing Then
            Return True
        End If
        ' Only the first matching row is read below.
        If tblItem.Rows.Count <= 0 Then
            Return True
        End If

        '校验是否需要辅助项
        If Val(tblItem.Rows(0)("FinItemDepartmentFlag").ToString) = 1 And VouDepartmentNo = "" Then
            strErrorMsg = "请填写分公司辅助项!"
            Return False
        End If

        If Val(tblItem.Rows(0)("FinItemSessionFlag").ToString) = 1 And VouSessionNo = "" Then
            strErrorMsg = "请填写部门辅助项!"
            Return False
        End If

        If Val(tblItem.Rows(0)("FinItemUserFlag").ToString) = 1 And VouUserNo = "" Then
            strErrorMsg = "请填写人员辅助项!"
            Return False
        End If

        If Val(tblItem.Rows(0)("FinItemCostCenterFlag").ToString) = 1 And VouCostCenterNo = "" Then
            strErrorMsg = "请填写利润中心辅助项!"
            Return False
        End If

        If Val(tblItem.Rows(0)("FinItemObjectFlag").ToString) = 1 And VouObjectNo = "" Then
            strErrorMsg = "请填写往来辅助项!"
            Return False
        End If

        ' The project item is checked by its status rather than by an empty string: any value
        ' other than fipOK fails when the flag is 1.
        If Val(tblItem.Rows(0)("FinItemProjectFlag").ToString) = 1 And FinItemProjectType <> AWFMSMainBase.FinBase.FinItemProjectTypeEnum.fipOK Then
            strErrorMsg = "请填写项目辅助项!"
            Return False
        End If

        ' Every auxiliary item that this account flags as required was supplied.
        Return True
    End Function

End Class
