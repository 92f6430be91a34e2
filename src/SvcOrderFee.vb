' Extends the base SvcOrderFee with the step that turns a fee into a bill. MakeFeeToAcc loads the
' fee, builds and saves a new SvcAccount from the fee's amounts, stores the new AccountID back on
' the fee and saves the fee. The list and string overloads repeat that single-fee call for each ID
' and discard its result. Messages set here take precedence over the base class's messages in
' ErrorMessage.
Imports System.Data.SqlClient
Imports AWSysBase.SysConst
Imports AWSysBase

Public Class SvcOrderFee
    Inherits AWFMSMainBase.SvcOrderFee

    Private strErrorMsg As String                       '=============函数返回时的出错提示

    Sub New()
        MyBase.New()
    End Sub

    Public ReadOnly Property ErrorMessage() As String
        '出口参数:	返回查询函数返回的出错提示字串
        Get
            ' A failure that the base class reports is in MyBase.ErrorMessage.
            Return If(String.IsNullOrEmpty(strErrorMsg), MyBase.ErrorMessage, strErrorMsg)
        End Get
    End Property

    '将费用生成账单
    Public Function MakeFeeToAcc(lMyOrderFeeID As Integer) As Integer
        ' -1 is returned for every refusal and failure, and strErrorMsg then says which one
        ' occurred.
        Dim lAccID As Integer = -1
        Try
            Dim objA As New SvcAccount
            objA.SetService(G_objService)
            If lMyOrderFeeID > 0 Then
                If LoadFromDB(lMyOrderFeeID) Then
                    ' AccountID -1 marks a fee that has not been billed yet, so a fee already
                    ' linked to an account is refused rather than billed twice.
                    If OrderFeeID > 0 And AccountID = -1 Then
                        objA.ClearData()
                        objA.ObjStatus = SysObjStatusConstants.EnmNew
                        ' The new account takes the fee's exchange rate, object, type, amounts and
                        ' currency, and MakingDate is stamped with the current time.
                        objA.AccExchRate = ExchangeRate
                        objA.AccountObjectNo = FeeObjectNo
                        objA.AccountType = AccountType
                        objA.TotalFeeAmount = FeeAmount
                        objA.TotalTaxAmount = TaxAmount
                        objA.CreditDebitType = CreditDebitType
                        objA.CurrencyType = CurrencyType
                        objA.MakingDate = Now()
                        objA.OrderBillID = OrderBillID
                        '增加所属主单号、子单号
                        objA.HBillID = HBillID
                        If objA.SaveToDB() Then
                            ' AccountID is copied onto the fee only after the account save
                            ' succeeded, and then the fee itself is saved.
                            AccountID = objA.AccountID
                            lAccID = objA.AccountID
                            SaveToDB()
                        Else
                            strErrorMsg = "生成账单数据保存出错"
                        End If
                    Else
                        strErrorMsg = "费用无法重复生成账单"
                    End If
                Else
                    strErrorMsg = "费用数据加载出错！"
                End If
            Else
                strErrorMsg = "查询数据为非法数据"
            End If
        Catch ex As Exception
            Throw ex
        End Try

        Return lAccID
    End Function

    Public Function MakeFeeToAcc(oList As List(Of Integer)) As Boolean
        Dim bIsSuccess As Boolean = False
        Try
            ' Each ID is billed independently, and the returned account IDs, including -1
            ' failures, are discarded, so True means only that no exception was thrown.
            oList.ForEach(Function(x) MakeFeeToAcc(CInt(x)))
            bIsSuccess = True
        Catch ex As Exception
            Throw ex
        End Try
        Return bIsSuccess
    End Function

    Public Function MakeFeeToAcc(oList As List(Of AWFMSMainBase.SvcOrderFee)) As Boolean
        Dim bIsSuccess As Boolean = False
        Try
            oList.ForEach(Function(x) MakeFeeToAcc(CInt(x.OrderFeeID)))
            bIsSuccess = True
        Catch ex As Exception
            Throw ex
        End Try
        Return bIsSuccess
    End Function

    Public Function MakeFeeToAcc(strOrderFeeIDs As String) As Boolean
        Dim bIsSuccess As Boolean = False
        Try
            Dim sArray() As String
            sArray = strOrderFeeIDs.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
            ' Empty entries are removed by the split, and each remaining entry goes through
            ' SB_MyVal and CInt before billing.
            sArray.ToList().ForEach(Function(x) MakeFeeToAcc(CInt(G_objService.SB_MyVal(x))))
            bIsSuccess = True
        Catch ex As Exception
            Throw ex
        End Try
        Return bIsSuccess
    End Function


End Class
