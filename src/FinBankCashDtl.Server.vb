''' <summary>
''' Holds one row of the FinBankCashDtl table, keyed by BankCashDtlID, and moves it to and from the
''' database through G_objService. A status field drives persistence. ClearData sets SysNew, and a
''' successful LoadFromDB sets SysLoad. Any property setter that really changes a value moves
''' SysLoad to SysEdit through ChangeObjStatus. SaveToDB then inserts for SysNew, updates for
''' SysEdit and writes nothing for SysLoad, returning to SysLoad on success. SetService must have
''' stored a connected service before any database call, and failures return False with text
''' appended to ErrorMessage.
''' </summary>
Public Class FinBankCashDtl
    Inherits AWSysBase.SysBaseCargo

    ''' <summary>
    ''' SaveToDB branches on this status, and every successful load or save resets it to SysLoad.
    ''' </summary>
    Private lObjStatus As AWSysBase.SysConst.SysObjStatusConstants
    ''' <summary>
    ''' Error handlers append to this rather than replace it, so messages pile up across calls until
    ''' a caller clears ErrorMessage.
    ''' </summary>
    Private strErrorMsg As String

    ''' <summary>
    ''' -1 means no row yet; SaveToDB fills it from the insert, and it is the WHERE key for updates.
    ''' </summary>
    Private lBankCashDtlID As Integer
    Private lBankCashID As Integer
    Private dFeeAmount As Double
    Private dtMakingDate As Date
    Private strMakingPersonNo As String
    Private lVoucherID As Integer

    Public Sub New()
        SetDefaultNew()
    End Sub

    ''' <summary>
    ''' On a disconnected service this returns False and leaves any previously stored G_objService
    ''' in place.
    ''' </summary>
    Public Function SetService(ByVal objSvc As AWSysBase.SysServer) As Boolean
        If objSvc.DB_IsConnect Then
            G_objService = objSvc
            Return True
        Else
            Return False
        End If
    End Function

    Public Property ObjStatus() As AWSysBase.SysConst.SysObjStatusConstants
        Get
            Return lObjStatus
        End Get
        Set(ByVal Value As AWSysBase.SysConst.SysObjStatusConstants)
            ' Writes the status directly without ChangeObjStatus, so a caller can force SysNew or
            ' SysEdit.
            If (lObjStatus <> Value) Then
                lObjStatus = Value
            End If
        End Set
    End Property

    Public Property ErrorMessage() As String
        Get
            Return strErrorMsg
        End Get
        Set(ByVal Value As String)
            strErrorMsg = Value
        End Set
    End Property

    Public Property BankCashDtlID() As Integer
        Get
            Return lBankCashDtlID
        End Get
        Set(ByVal Value As Integer)
            ' Unlike the other setters this does not call ChangeObjStatus, so on a loaded object
            ' changing only the key leaves SysLoad and SaveToDB writes nothing.
            lBankCashDtlID = Value
        End Set
    End Property

    Public Property BankCashID() As Integer
        Get
            Return lBankCashID
        End Get
        Set(ByVal Value As Integer)
            ' Assigning the current value leaves the status alone, so re-setting loaded values
            ' keeps SaveToDB a no-op.
            If lBankCashID <> Value Then
                lBankCashID = Value
                Call ChangeObjStatus()
            End If
        End Set
    End Property

    Public Property FeeAmount() As Double
        Get
            Return dFeeAmount
        End Get
        Set(ByVal Value As Double)
            If dFeeAmount <> Value Then
                dFeeAmount = Value
                Call ChangeObjStatus()
            End If
        End Set
    End Property

    Public Property MakingDate() As Date
        Get
            Return dtMakingDate
        End Get
        Set(ByVal Value As Date)
            If dtMakingDate <> Value Then
                dtMakingDate = Value
                Call ChangeObjStatus()
            End If
        End Set
    End Property

    Public Property MakingPersonNo() As String
        Get
            Return strMakingPersonNo
        End Get
        Set(ByVal Value As String)
            ' VB string inequality treats Nothing and "" as equal, so swapping one for the other
            ' does not mark the object edited.
            If strMakingPersonNo <> Value Then
                strMakingPersonNo = Value
                Call ChangeObjStatus()
            End If
        End Set
    End Property

    Public Property VoucherID() As Integer
        Get
            Return lVoucherID
        End Get
        Set(ByVal Value As Integer)
            If lVoucherID <> Value Then
                lVoucherID = Value
                Call ChangeObjStatus()
            End If
        End Set
    End Property

    Public Function LoadFromDB(Optional ByVal lKey As Integer = -1) As Boolean
        On Error GoTo L1
        ' The default -1 means reload the current key; a fresh object also holds -1, so it returns
        ' False without touching data or the error text.
        If lKey < 0 Then
            lKey = lBankCashDtlID
        End If

        If lKey < 0 Then
            Return False
        End If

        LoadFromDB = False
        If G_objService.DB_IsConnect = True Then
            If LoadDataFromDB(lKey) Then
                lBankCashDtlID = lKey
                LoadFromDB = True
            Else
                ' A missing row jumps to L1, where ClearData wipes the earlier field values and
                ' resets the status to SysNew.
                GoTo L1
            End If
        Else
            strErrorMsg = "没有数据库联结!"
            GoTo L1
        End If

        ' The status is set only after the fields are filled; LoadDataFromDB writes fields
        ' directly, so no setter moves it to SysEdit.
        lObjStatus = AWSysBase.SysConst.SysObjStatusConstants.SysLoad

        Exit Function
L1:
        Call ClearData()
        strErrorMsg = strErrorMsg & ErrorToString()
        Return False
    End Function

    ''' <summary>
    ''' Turns the object into a template for a new row. Example: after loading row 7, CopyFromDB(7)
    ''' only flips the status to SysNew and keeps ID 7 until SaveToDB replaces it with the insert
    ''' ID. For any other key it loads that row and sets the ID to -1.
    ''' </summary>
    Public Function CopyFromDB(Optional ByVal lKey As Integer = -1) As Boolean
        If lKey < 0 Then
            lKey = lBankCashDtlID
        End If

        If lKey < 0 Then
            Return False
        End If

        If lKey = lBankCashDtlID And lObjStatus = AWSysBase.SysConst.SysObjStatusConstants.SysLoad Then
            lObjStatus = AWSysBase.SysConst.SysObjStatusConstants.SysNew
            Return True
        Else
            If LoadFromDB(lKey) Then
                lBankCashDtlID = -1
                lObjStatus = AWSysBase.SysConst.SysObjStatusConstants.SysNew
                Return True
            Else
                Return False
            End If
        End If

    End Function

    Public Function SaveToDB() As Boolean
        On Error GoTo L1
        Dim strSQL As String
        If G_objService.DB_IsConnect = True Then
            Select Case lObjStatus
                Case AWSysBase.SysConst.SysObjStatusConstants.SysNew
                    ' DB_GetInsertID's result overwrites the key before the check, and only a
                    ' value above 0 counts as success.
                    strSQL = GetInsertSQL() : lBankCashDtlID = G_objService.DB_GetInsertID(strSQL, False)
                    If lBankCashDtlID > 0 Then
                        lObjStatus = AWSysBase.SysConst.SysObjStatusConstants.SysLoad
                        SaveToDB = True
                    Else
                        strErrorMsg = "新增数据错误!"
                        GoTo L1
                    End If
                Case AWSysBase.SysConst.SysObjStatusConstants.SysEdit
                    strSQL = GetUpdateSQL()
                    If G_objService.DB_ExecUpdateSQL(strSQL, False) Then
                        lObjStatus = AWSysBase.SysConst.SysObjStatusConstants.SysLoad
                        SaveToDB = True
                    Else
                        strErrorMsg = "更新数据错误!"
                        GoTo L1
                    End If
                ' Nothing has changed since the load or save, so it returns True without any SQL.
                Case AWSysBase.SysConst.SysObjStatusConstants.SysLoad
                    SaveToDB = True
                ' This branch is reached by SysDeleted or any other value set through ObjStatus.
                Case Else
                    strErrorMsg = "当前对象状态错误!"
                    GoTo L1
            End Select
        Else
            strErrorMsg = "没有数据库联结!"
            GoTo L1
        End If

        Exit Function
L1:
        strErrorMsg = strErrorMsg & ErrorToString()
        Return False
    End Function

    Public Function Delete(Optional ByVal lKey As Integer = -1) As Boolean
        On Error GoTo L1
        Dim strSQL As String
        ' The key may differ from this object's ID, yet a successful delete still clears this
        ' object's own fields afterwards.
        If lKey < 0 Then
            lKey = lBankCashDtlID
        End If

        If lKey < 0 Then
            Delete = False
            strErrorMsg = "请输入编号!"
            Exit Function
        End If

        Delete = False
        If G_objService.DB_IsConnect = True Then
            strSQL = "Delete From FinBankCashDtl Where BankCashDtlID= " & lKey
            If G_objService.DB_ExecUpdateSQL(strSQL, False) Then
                lObjStatus = AWSysBase.SysConst.SysObjStatusConstants.SysNew
                Delete = True
            Else
                strErrorMsg = "删除数据错误!"
                GoTo L1
            End If
            Delete = True
        Else
            strErrorMsg = "没有数据库联结!"
            GoTo L1
        End If
        ' The row is gone, so the fields go back to SysNew defaults with ID -1.
        Call ClearData()

        Exit Function
L1:
        strErrorMsg = strErrorMsg & ErrorToString()
        Return False
    End Function

    Private Function LoadDataFromDB(ByVal lKey As Integer) As Boolean
        Dim rsTmp As ADODB.Recordset
        On Error GoTo L0
        rsTmp = G_objService.DB_ExecSelectSQL("Select * From FinBankCashDtl Where BankCashDtlID = " & lKey, False)
        ' With no matching row the fields stay untouched and False is returned; LoadFromDB then
        ' clears them.
        If rsTmp.EOF Then
            LoadDataFromDB = False
            rsTmp.Close()
            Exit Function
        Else
            LoadDataFromDB = True
        End If

        ' CInt rounds half to even and raises on overflow, and a raised error lands in L0.
        lBankCashDtlID = CInt(G_objService.SB_MyVal(rsTmp.Fields("BankCashDtlID").Value))
        lBankCashID = CInt(G_objService.SB_MyVal(rsTmp.Fields("BankCashID").Value))
        dFeeAmount = G_objService.SB_MyVal(rsTmp.Fields("FeeAmount").Value)
        dtMakingDate = G_objService.DB_MyDate(rsTmp.Fields("MakingDate").Value)
        strMakingPersonNo = G_objService.SB_MyTrim(rsTmp.Fields("MakingPersonNo").Value)
        lVoucherID = CInt(G_objService.SB_MyVal(rsTmp.Fields("VoucherID").Value))
        rsTmp.Close()

        Exit Function
L0:
        ' The recordset is closed only if it was created and is still open, so the handler never
        ' calls Close on Nothing or on a closed recordset.
        If Not rsTmp Is Nothing AndAlso rsTmp.State = ADODB.ObjectStateEnum.adStateOpen Then
            rsTmp.Close()
        End If
        strErrorMsg = strErrorMsg & ErrorToString()
        Return False
    End Function

    ''' <summary>
    ''' Every column is written, not just the changed ones, and the row is picked by lBankCashDtlID.
    ''' </summary>
    Friend Function GetUpdateSQL() As String
        Dim strSQL As String
        strSQL = "Update FinBankCashDtl Set "
        strSQL = strSQL & "BankCashID=" & lBankCashID & ","
        strSQL = strSQL & "FeeAmount=" & dFeeAmount & ","
        ' The date goes out as a quoted text literal, e.g. 2 March 2015 14:05 becomes '2015-03-02
        ' 14:05:00'.
        strSQL = strSQL & "MakingDate='" & Format(dtMakingDate, "yyyy-MM-dd HH:mm:ss") & "',"
        ' Only the text field passes through SB_FormatSQLString before quoting; the numbers are
        ' concatenated bare.
        strSQL = strSQL & "MakingPersonNo='" & G_objService.SB_FormatSQLString(strMakingPersonNo) & "',"
        strSQL = strSQL & "VoucherID=" & lVoucherID & ""
        strSQL = strSQL & " Where BankCashDtlID=" & lBankCashDtlID
        Return strSQL
    End Function

    ''' <summary>
    ''' BankCashDtlID is left out because the database assigns it and SaveToDB reads it back through
    ''' DB_GetInsertID.
    ''' </summary>
    Friend Function GetInsertSQL() As String
        Dim strSQL As String
        strSQL = "Insert Into FinBankCashDtl ("
        strSQL = strSQL & "BankCashID,"
        strSQL = strSQL & "FeeAmount,"
        strSQL = strSQL & "MakingDate,"
        strSQL = strSQL & "MakingPersonNo,"
        strSQL = strSQL & "VoucherID"
        strSQL = strSQL & ") Values("
        strSQL = strSQL & lBankCashID & ","
        strSQL = strSQL & dFeeAmount & ","
        strSQL = strSQL & "'" & Format(dtMakingDate, "yyyy-MM-dd HH:mm:ss") & "',"
        strSQL = strSQL & "'" & G_objService.SB_FormatSQLString(strMakingPersonNo) & "',"
        strSQL = strSQL & lVoucherID & ""
        strSQL = strSQL & ")"
        Return strSQL
    End Function

    Public Sub ClearData(Optional ByVal bCopy As Boolean = False)
        ' Resets everything to a new, unsaved state: IDs -1, fee 0, empty person number.
        lObjStatus = AWSysBase.SysConst.SysObjStatusConstants.SysNew

        lBankCashDtlID = -1
        lBankCashID = -1
        dFeeAmount = 0
        ' 1900-01-01 serves as the blank date, so saving a cleared object writes
        ' MakingDate='1900-01-01 00:00:00'.
        dtMakingDate = CDate("1900-01-01")
        strMakingPersonNo = ""
        lVoucherID = -1

    End Sub

    Private Sub SetDefaultNew()
        Call ClearData()

    End Sub

    ''' <summary>
    ''' Only SysLoad moves to SysEdit. SysNew stays so an edited new object is still inserted, and
    ''' SysDeleted stays so SaveToDB reports a state error.
    ''' </summary>
    Private Sub ChangeObjStatus()

        Select Case lObjStatus
            Case AWSysBase.SysConst.SysObjStatusConstants.SysNew
            Case AWSysBase.SysConst.SysObjStatusConstants.SysEdit
            Case AWSysBase.SysConst.SysObjStatusConstants.SysLoad
                lObjStatus = AWSysBase.SysConst.SysObjStatusConstants.SysEdit
            Case AWSysBase.SysConst.SysObjStatusConstants.SysDeleted
        End Select

    End Sub

End Class
