''' <summary>
''' Provides voucher helpers that read codes from MTObject by ObjectNo and round amounts to two
''' decimals.
''' </summary>
Module modVoucher
    Public Function VoucherCvtObjToFinCode(ByVal G_objservice As AWSysBase.SysServer, _
                                           ByVal strObjectNo As String, ByVal lCrediDebitType As Integer) As String

        Dim RSTmp As ADODB.Recordset
        Dim strSQL As String

        strSQL = "Select FinCode,CustomCode from MTObject " & _
              "Where ObjectNo='" & G_objservice.SB_FormatSQLString(strObjectNo) & "'"

        RSTmp = G_objservice.DB_ExecSelectSQL(strSQL, False)
        If Not RSTmp.EOF Then
            ' A type of 1 returns FinCode, and any other value returns CustomCode. An unknown
            ' object gives "".
            If lCrediDebitType = 1 Then
                Return G_objservice.SB_MyTrim(RSTmp.Fields("FinCode").Value)
            Else
                Return G_objservice.SB_MyTrim(RSTmp.Fields("CustomCode").Value)
            End If
        Else
            Return ""
        End If
    End Function

    Public Function VoucherGetBankCurr(G_objService As AWSysBase.SysServer, strBankNo As String) As Integer
        Dim strSQL As String, RSTmp As ADODB.Recordset
        strSQL = "Select GiftType From MTObject Where ObjectNo='" & G_objService.SB_FormatSQLString(strBankNo) & "'"
        RSTmp = G_objService.DB_ExecSelectSQL(strSQL, False)
        ' An unknown bank number gives currency type 0.
        If Not RSTmp.EOF Then
            Return G_objService.SB_MyVal(RSTmp.Fields("GiftType").Value)
        Else
            Return 0
        End If
    End Function


    Public Function VoucherFormatMoney(ByVal dMoney As Decimal) As Decimal
        ' Math.Round on a Decimal rounds halves to even, so 2.125 alone would give 2.12. Adding
        ' the tiny offset makes it 2.13.
        dMoney = dMoney + 0.00000001
        Return Math.Round(dMoney, 2)
    End Function

End Module
