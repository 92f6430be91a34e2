''' <summary> 
''' 会计凭证处理服务类
''' </summary> 
Public Class SvcAccountService

    ''' <summary>
    ''' The SysServer created here supplies the person number that SetConfirmFlag and SetRedFlag
    ''' write.
    ''' </summary>
    Public Sub New()
        G_objService = New AWSysBase.SysServer
    End Sub

    Protected Property G_objService As AWSysBase.SysServer

    ''' <summary>
    ''' Uses the same member values as SvcAccountNew.AccCheckItem, and each member except None is
    ''' one bit so callers can Or several tests together.
    ''' </summary>
    Public Enum AccCheckItem As Long
        None = -1
        ConfirmFlag0 = 1
        ConfirmFlag1 = 2
        CheckFlag0 = 4
        CheckFlag1 = 8
        PrintFlag0 = 16
        PrintFlag1 = 32
        FinOverFlag0 = 64
        FinOverFlag1 = 128
        FinCloseFlag0 = 256
        FinCloseFlag1 = 512
        OverFlag0 = 1024
        OverFlag1 = 2048
        OverFlag2 = 4096
        PayFlag0 = 8192
        PayFlag1 = 16384
        RedFlag0 = 32768
        RedFlag1 = 65536
        AccProFlag0 = 131072
        AccProFlag1 = 262144
        FatherIDNotExists = 524288
        FatherIDExists = 1048576
        AccProState0 = 2097152
        AccProState1 = 4194304
        AccVoucherIDNotExists = 8388608
        AccVoucherIDExists = 16777216
        StatementFlag0 = 33554432
        StatementFlag1 = 67108864
        SuperChangeFlag0 = 134217728
        SuperChangeFlag1 = 268435456
        ProfitShareFlag0 = 536870912
        ProfitShareFlag1 = 1073741824
        AccChkType0 = &H80000000L
        AccChkType1 = &H100000000L
        CheckAmountNotExists = &H200000000L
        CheckAmountExists = &H400000000L
        FeeConfirmCodeNotExists = &H800000000L
        FeeConfirmCodeExists = &H1000000000L
        AccOutVoucherIDNotExists = &H2000000000L
        AccOutVoucherIDExists = &H4000000000L
        AccumulatedIDNotExists = &H8000000000L
        AccumulatedIDExists = &H10000000000L
        ProfitShareExportFlag0 = &H20000000000L
        ProfitShareExportFlag1 = &H40000000000L
        PrintPreFlag0 = &H80000000000L
        PrintPreFlag1 = &H100000000000L
        SplitFlag0 = &H200000000000L
        SplitFlag1 = &H400000000000L
        ProfitSharedFeeFlag0 = &H800000000000L
        ProfitSharedFeeFlag1 = &H1000000000000L
        PayFlag2 = &H2000000000000L
        StatementFlag2 = &H4000000000000L
        AdjustFlag0 = &H8000000000000L
        AdjustFlag1 = &H10000000000000L

    End Enum

    ''' <summary>
    ''' Returns True as soon as any requested bit matches the account, so the bits act as
    ''' alternatives; for example, items = ConfirmFlag1 Or CheckFlag0 (2 Or 4 = 6) on an account
    ''' with ConfirmFlag 0 and CheckFlag 0 fails the ConfirmFlag1 test and then matches at
    ''' CheckFlag0. Bits that no test below reads, such as FatherIDExists or SplitFlag1, cannot make
    ''' the result True on their own.
    ''' </summary>
    Public Function CheckAccItem(ByVal items As AccCheckItem, acc As AWFMSMainBase.SvcAccount) As Boolean
        If IsNothing(acc) Then Return False

        ' None has every bit set, so without this early return every And test below would be
        ' nonzero and any account would match its first listed state.
        If items = AccCheckItem.None Then
            Return False
        End If
        ' Each test pairs one bit with one stored flag value; for example, ConfirmFlag0 matches
        ' ConfirmFlag = 0 and ConfirmFlag1 matches ConfirmFlag = 1, so asking for both matches
        ' either value.
        If (AccCheckItem.ConfirmFlag0 And items) <> 0 AndAlso acc.ConfirmFlag = 0 Then
            Return True
        End If
        If (AccCheckItem.ConfirmFlag1 And items) <> 0 AndAlso acc.ConfirmFlag = 1 Then
            Return True
        End If
        If (AccCheckItem.CheckFlag0 And items) <> 0 AndAlso acc.CheckFlag = 0 Then
            Return True
        End If
        If (AccCheckItem.CheckFlag1 And items) <> 0 AndAlso acc.CheckFlag = 1 Then
            Return True
        End If
        If (AccCheckItem.PayFlag0 And items) <> 0 AndAlso acc.PayFlag = 0 Then
            Return True
        End If
        If (AccCheckItem.PayFlag1 And items) <> 0 AndAlso acc.PayFlag = 1 Then
            Return True
        End If
        ' PayFlag, StatementFlag and OverFlag have three tested states (0, 1 and 2), while the
        ' other flags here have two.
        If (AccCheckItem.PayFlag2 And items) <> 0 AndAlso acc.PayFlag = 2 Then
            Return True
        End If
        If (AccCheckItem.StatementFlag0 And items) <> 0 AndAlso acc.StatementFlag = 0 Then
            Return True
        End If
        If (AccCheckItem.StatementFlag1 And items) <> 0 AndAlso acc.StatementFlag = 1 Then
            Return True
        End If
        If (AccCheckItem.StatementFlag2 And items) <> 0 AndAlso acc.StatementFlag = 2 Then
            Return True
        End If
        If (AccCheckItem.PrintFlag0 And items) <> 0 AndAlso acc.PrintFlag = 0 Then
            Return True
        End If
        If (AccCheckItem.PrintFlag1 And items) <> 0 AndAlso acc.PrintFlag = 1 Then
            Return True
        End If
        If (AccCheckItem.OverFlag0 And items) <> 0 AndAlso acc.OverFlag = 0 Then
            Return True
        End If
        If (AccCheckItem.OverFlag1 And items) <> 0 AndAlso acc.OverFlag = 1 Then
            Return True
        End If
        If (AccCheckItem.OverFlag2 And items) <> 0 AndAlso acc.OverFlag = 2 Then
            Return True
        End If
        If (AccCheckItem.RedFlag0 And items) <> 0 AndAlso acc.RedFlag = 0 Then
            Return True
        End If
        If (AccCheckItem.RedFlag1 And items) <> 0 AndAlso acc.RedFlag = 1 Then
            Return True
        End If
        If (AccCheckItem.AccProFlag0 And items) <> 0 AndAlso acc.AccProFlag = 0 Then
            Return True
        End If
        If (AccCheckItem.AccProFlag1 And items) <> 0 AndAlso acc.AccProFlag = 1 Then
            Return True
        End If
        If (AccCheckItem.SuperChangeFlag0 And items) <> 0 AndAlso acc.SuperChangeFlag = 0 Then
            Return True
        End If
        If (AccCheckItem.SuperChangeFlag1 And items) <> 0 AndAlso acc.SuperChangeFlag = 1 Then
            Return True
        End If
        If (AccCheckItem.PrintPreFlag0 And items) <> 0 AndAlso acc.PrintPreFlag = 0 Then
            Return True
        End If
        If (AccCheckItem.PrintPreFlag1 And items) <> 0 AndAlso acc.PrintPreFlag = 1 Then
            Return True
        End If
        If (AccCheckItem.FinOverFlag0 And items) <> 0 AndAlso acc.FinOverFlag = 0 Then
            Return True
        End If
        If (AccCheckItem.FinOverFlag1 And items) <> 0 AndAlso acc.FinOverFlag = 1 Then
            Return True
        End If
        If (AccCheckItem.FinCloseFlag0 And items) <> 0 AndAlso acc.FinCloseFlag = 0 Then
            Return True
        End If
        If (AccCheckItem.FinCloseFlag1 And items) <> 0 AndAlso acc.FinCloseFlag = 1 Then
            Return True
        End If
        ' The NotExists and Exists bits for CheckAmount test for zero and for any nonzero amount,
        ' negatives included.
        If (AccCheckItem.CheckAmountNotExists And items) <> 0 AndAlso acc.CheckAmount = 0 Then
            Return True
        End If
        If (AccCheckItem.CheckAmountExists And items) <> 0 AndAlso acc.CheckAmount <> 0 Then
            Return True
        End If
        ' An AccVoucherID of "-1" counts as absent, like null or empty, and the Exists test below
        ' rejects all three.
        If (AccCheckItem.AccVoucherIDNotExists And items) <> 0 AndAlso (String.IsNullOrEmpty(acc.AccVoucherID) OrElse "-1".Equals(acc.AccVoucherID)) Then
            Return True
        End If
        If (AccCheckItem.AccVoucherIDExists And items) <> 0 AndAlso (Not String.IsNullOrEmpty(acc.AccVoucherID) AndAlso Not "-1".Equals(acc.AccVoucherID)) Then
            Return True
        End If

        ' Reached when no requested condition holds, and also when items is 0.
        Return False
    End Function

    ''' <summary>
    ''' 设置单据DNT的确认相关属性
    ''' </summary>
    ''' <param name="clear">true表示清除，false表示设置</param>
    ''' <param name="acc">会计凭证</param>
    ''' <param name="copyTo">不为空时，设置的属性原样复制到新的acc</param>
    Public Sub SetConfirmFlag(ByVal clear As Boolean, ByVal acc As AWFMSMainBase.SvcAccount, copyTo As AWFMSMainBase.SvcAccount)
        ' A null account is a no-op, even when copyTo is given.
        If IsNothing(acc) Then
            Return
        End If
        ' When copyTo is given, clear is ignored: acc is only read and its three confirm fields
        ' are copied as they are.
        If Not IsNothing(copyTo) Then
            copyTo.ConfirmFlag = acc.ConfirmFlag
            copyTo.ConfirmDate = acc.ConfirmDate
            copyTo.ConfirmPersonNo = acc.ConfirmPersonNo
        ElseIf clear Then
            acc.ConfirmFlag = 0
            ' A cleared date is stored as 1900-01-01, not Nothing.
            acc.ConfirmDate = New Date(1900, 1, 1)
            acc.ConfirmPersonNo = String.Empty
        Else
            acc.ConfirmFlag = 1
            acc.ConfirmDate = Date.Now
            ' The person number comes from parameter 101 of the SysServer created in the
            ' constructor.
            acc.ConfirmPersonNo = G_objService.LG_GetParaStr(101)
        End If
    End Sub

    ''' <summary>
    ''' Passes Nothing for copyTo, so this overload always sets or clears the red fields on acc
    ''' itself.
    ''' </summary>
    Public Sub SetRedFlag(ByVal clear As Boolean, ByVal acc As AWFMSMainBase.SvcAccount)
        SetRedFlag(clear, acc, Nothing)
    End Sub

    ''' <summary>
    ''' 设置单据的红冲相关属性
    ''' </summary>
    ''' <param name="clear">true表示清除，false表示设置</param>
    ''' <param name="acc">会计凭证</param>
    ''' <param name="copyTo">不为空时，设置的属性原样复制到新的acc</param>
    Public Sub SetRedFlag(ByVal clear As Boolean, ByVal acc As AWFMSMainBase.SvcAccount, copyTo As AWFMSMainBase.SvcAccount)
        ' A null account is a no-op; when copyTo is given, acc is only read and clear has no
        ' effect.
        If IsNothing(acc) Then
            Return
        End If
        If Not IsNothing(copyTo) Then
            copyTo.RedFlag = acc.RedFlag
            copyTo.RedDate = acc.RedDate
            copyTo.RedPersonNo = acc.RedPersonNo
        ElseIf clear Then
            acc.RedFlag = 0
            ' Uses the same 1900-01-01 cleared date as SetConfirmFlag.
            acc.RedDate = New Date(1900, 1, 1)
            acc.RedPersonNo = String.Empty
        Else
            acc.RedFlag = 1
            acc.RedDate = Date.Now
            ' Takes the person number from the same parameter 101 that SetConfirmFlag uses.
            acc.RedPersonNo = G_objService.LG_GetParaStr(101)
        End If
    End Sub

End Class
