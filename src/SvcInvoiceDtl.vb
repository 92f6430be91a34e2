''' <summary>
''' 账单类.
''' </summary>
Public Class SvcInvoiceDtl
    Inherits AWFMSMainBase.SvcInvoiceDtl
    Private strErrorMsg As String

    Public ReadOnly Property ErrorMessage() As String
        Get
            ' A failure that the base class reports is in MyBase.ErrorMessage.
            Return If(String.IsNullOrEmpty(strErrorMsg), MyBase.ErrorMessage, strErrorMsg)
        End Get
    End Property

    ''' <summary>
    ''' 生成一个新的账单的流水号
    ''' </summary>
    ''' <returns>账单流水号，String；</returns>
    Public Function GetDtlFlowNo() As String
        Dim strRet As String
        strRet = "111MFWIK"
        strRet += Format(Now, "yyyyMMdd")
        strRet += "ZSFMS"
        Dim strLastNo As String

        ' The prefix is 8 + 8 + 5 = 21 characters, so the filter matches only 25-character flow
        ' numbers that start with today's prefix.
        strLastNo = Me.G_objService.SB_GetNextIndex("SvcInvoiceDtl", "InvoiceDtlFlowNo", "substring(InvoiceDtlFlowNo,1,21)='" + strRet + "'and len(InvoiceDtlFlowNo)=25", "0001")
        ' A result of four characters or fewer is appended as the suffix; a longer one is returned
        ' whole.
        If strLastNo.Length > 4 Then
            Return strLastNo
        Else
            strRet += strLastNo
        End If
        Return strRet
    End Function

End Class
