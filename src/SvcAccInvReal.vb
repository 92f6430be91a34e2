''' <summary>
''' Maps one row of the SvcAccInvReal table, keyed by AccInvRealID and linking an AccountId to an
''' InvoiceId, onto an object that tracks whether the row must be inserted, updated or left alone.
''' The property setters move a loaded (Old) object to Changed through ChangeObjStatus, and SaveToDB
''' chooses INSERT or UPDATE SQL from that status. LoadFromDB reads a row through LoadDataFromDB and
''' marks it Old. CopyFromDB turns a loaded row into an unsaved new one, and Delete removes the row
''' and resets the fields. SetService must first be given a connected service, because every
''' database step goes through the shared G_objService.
''' </summary>
Public Class SvcAccInvReal
    Inherits AWSysBase.SysBaseCargo

    '定义对象的状态 数据库联结
    Private lObjStatus As AWSysBase.SysConst.SysObjStatusConstants     '数据库状态
    ''' <summary>
    ''' Failure paths append ErrorToString() to the text already held here, and no method in this
    ''' class resets it, so messages from earlier failures stay in front of later ones.
    ''' </summary>
    Private strErrorMsg As String                                  '出错信息


    ''*** 定义属性变数
    Private lAccInvRealID As Integer
    Private lAccountId As Integer
    Private lInvoiceId As Integer
    Private strMakingPersonNo As String
    Private dtMakingDate As Date
    ''*** 定义属性变数 结束

    '设置数据服务,每个Module一个 供其它服务调用功能
    Public Function SetService(ByVal objSvc As AWSysBase.SysServer) As Boolean
        ' The service is stored only when it reports a live connection. Otherwise any previously
        ' stored G_objService stays in place and False is returned.
        If objSvc.DB_IsConnect Then
            G_objService = objSvc
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' 设置或读取对象状态.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property ObjStatus() As AWSysBase.SysConst.SysObjStatusConstants
        Get
            Return lObjStatus
        End Get
        Set(ByVal value As AWSysBase.SysConst.SysObjStatusConstants)
            ' Assigning ObjStatus directly bypasses ChangeObjStatus, so a caller can force any
            ' state, including Old on an object that was never loaded.
            If lObjStatus = value Then Exit Property
            lObjStatus = value
        End Set
    End Property

    ''' <summary>
    ''' 读取操作返回的错误信息.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property ErrorMessage() As String
        Get
            Return strErrorMsg
        End Get
        Set(ByVal value As String)
            strErrorMsg = value
        End Set
    End Property


#Region "定义属性读写方法"
    Public Property AccInvRealID() As Integer
        Get
            Return lAccInvRealID
        End Get
        Set(ByVal value As Integer)
            ' Unlike the other setters, changing the key does not call ChangeObjStatus, so a new
            ' key alone does not mark the object for an UPDATE.
            lAccInvRealID = value
        End Set
    End Property
    Public Property AccountId() As Integer
        Get
            Return lAccountId
        End Get
        Set(ByVal value As Integer)
            ' Assigning the value already held leaves the status untouched, so re-setting an
            ' unchanged field on an Old object does not cause a needless UPDATE.
            If Not (lAccountId = value) Then
                lAccountId = value
                Call ChangeObjStatus()
            End If
        End Set
    End Property
    Public Property InvoiceId() As Integer
        Get
            Return lInvoiceId
        End Get
        Set(ByVal value As Integer)
            If Not (lInvoiceId = value) Then
                lInvoiceId = value
                Call ChangeObjStatus()
            End If
        End Set
    End Property
    Public Property MakingPersonNo() As String
        Get
            Return strMakingPersonNo
        End Get
        Set(ByVal value As String)
            ' VB string equality treats Nothing and "" as equal, so switching between them does
            ' not mark the object Changed.
            If Not (strMakingPersonNo = value) Then
                strMakingPersonNo = value
                Call ChangeObjStatus()
            End If
        End Set
    End Property
    Public Property MakingDate() As Date
        Get
            Return dtMakingDate
        End Get
        Set(ByVal value As Date)
            If Not (dtMakingDate = value) Then
                dtMakingDate = value
                Call ChangeObjStatus()
            End If
        End Set
    End Property


#End Region


    ''' <summary>
    ''' The default of -1 means "use the current key". If the key is still negative after that
    ''' substitution, the method returns False without clearing fields or setting a message.
    ''' </summary>
    Public Function LoadFromDB(Optional ByVal lKey As Integer = -1) As Boolean
        On Error GoTo L1
        Dim BRC As Boolean

        If lKey < 0 Then lKey = lAccInvRealID
        If lKey < 0 Then Return False

        BRC = False
        If G_objService.DB_IsConnect Then
            If LoadDataFromDB(lKey) Then
                lAccInvRealID = lKey
                BRC = True
            Else
                GoTo L1
            End If
        Else
            strErrorMsg = "没有数据库联结!"
            GoTo L1
        End If

        ' Old is set only after the row's values are in the fields, so any later setter call that
        ' changes a value turns the object into Changed.
        lObjStatus = AWSysBase.SysConst.SysObjStatusConstants.Old

        Return BRC
' Both an explicit GoTo and a runtime error caught by On Error land here. ClearData then resets
' the object to an empty new state (status None, IDs -1) before the error text is appended.
L1:
        Call ClearData(False)
        strErrorMsg = strErrorMsg & ErrorToString()
        Return False
    End Function

    ''' <summary>
    ''' Produces an unsaved copy of a stored row: its values are kept, the status becomes None, and
    ''' the next SaveToDB inserts a new row. When this object already holds row 7 as Old,
    ''' CopyFromDB(7) skips the database and only flips the status. The key then stays 7 until
    ''' SaveToDB overwrites it with the new ID.
    ''' </summary>
    Public Function CopyFromDB(Optional ByVal lKey As Integer = -1) As Boolean
        If lKey < 0 Then lKey = lAccInvRealID
        If lKey < 0 Then Return False

        If lKey = lAccInvRealID And lObjStatus = AWSysBase.SysConst.SysObjStatusConstants.Old Then
            lObjStatus = AWSysBase.SysConst.SysObjStatusConstants.None
            Return True
        End If

        If LoadFromDB(lKey) Then
            lAccInvRealID = -1
            lObjStatus = AWSysBase.SysConst.SysObjStatusConstants.None
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' The action depends on the status. None runs an INSERT and stores the returned ID. Changed
    ''' runs an UPDATE keyed on lAccInvRealID. Old has nothing to write and returns True. Any other
    ''' state, such as NewFromCopy, fails.
    ''' </summary>
    Public Function SaveToDB() As Boolean
        On Error GoTo L1
        Dim strSQL As String, bBRC As Boolean

        If G_objService.DB_IsConnect Then
            Select Case lObjStatus
                Case AWSysBase.SysConst.SysObjStatusConstants.None
                    strSQL = GetInsertSQL()
                    lAccInvRealID = G_objService.DB_GetInsertID(strSQL, False)
                    ' An ID of zero or below from DB_GetInsertID counts as a failed insert, and
                    ' lAccInvRealID keeps that returned value.
                    If lAccInvRealID > 0 Then
                        lObjStatus = AWSysBase.SysConst.SysObjStatusConstants.Old
                        bBRC = True
                    Else
                        strErrorMsg = "新增数据错误!"
                        GoTo L1
                    End If
                Case AWSysBase.SysConst.SysObjStatusConstants.Changed
                    strSQL = GetUpdateSQL()
                    If G_objService.DB_ExecUpdateSQL(strSQL, False) Then
                        lObjStatus = AWSysBase.SysConst.SysObjStatusConstants.Old
                        bBRC = True
                    Else
                        strErrorMsg = "更新数据错误!"
                        GoTo L1
                    End If
                Case AWSysBase.SysConst.SysObjStatusConstants.Old
                    bBRC = True
                Case Else
                    strErrorMsg = "当前对象状态错误!"
                    GoTo L1
            End Select
        Else
            strErrorMsg = "没有数据库联结!"
            GoTo L1
        End If
        Return bBRC
L1:
        strErrorMsg = strErrorMsg & ErrorToString()
        Return False
    End Function

    ''' <summary>
    ''' The key falls back to the loaded ID. Even when a different key is passed, a successful
    ''' delete still clears this object's fields through ClearData.
    ''' </summary>
    Public Function Delete(Optional ByVal lKey As Integer = -1) As Boolean
        On Error GoTo L1
        Dim strSQL As String
        Dim BBRC As Boolean

        If lKey < 0 Then lKey = lAccInvRealID
        If lKey < 0 Then
            BBRC = False
            strErrorMsg = "请输入编号!"
            Return BBRC
        End If


        BBRC = False
        If G_objService.DB_IsConnect Then
            strSQL = "Delete From SvcAccInvReal Where AccInvRealID= " & lKey
            If G_objService.DB_ExecUpdateSQL(strSQL, False) Then
                lObjStatus = AWSysBase.SysConst.SysObjStatusConstants.None
                BBRC = True
            Else
                strErrorMsg = "删除数据错误!"
                GoTo L1
            End If
            BBRC = True
        Else
            strErrorMsg = "没有数据库联结!"
            GoTo L1
        End If
        ' ClearData runs only after a successful delete, leaving status None with IDs -1, so a
        ' later SaveToDB would insert a fresh row.
        ClearData()

        Return BBRC
L1:
        strErrorMsg = strErrorMsg & ErrorToString()
        Return False
    End Function

    ''' <summary>
    ''' Fills the fields directly rather than through the setters, so loading never changes the
    ''' status. LoadFromDB sets Old afterwards.
    ''' </summary>
    Private Function LoadDataFromDB(ByVal lKey As Integer) As Boolean
        On Error GoTo L0

        Dim RSTmp As ADODB.Recordset
        Dim strSQL As String

        strSQL = "Select * From SvcAccInvReal Where AccInvRealID = " & lKey

        RSTmp = CType(G_objService.DB_ExecSelectSQL(strSQL, False), ADODB.Recordset)

        ' A missing row returns False without adding any error text, and LoadFromDB then takes its
        ' clear-and-fail path.
        If RSTmp.EOF = True Then
            RSTmp.Close()
            LoadDataFromDB = False
            Exit Function
        End If

        LoadDataFromDB = True

        lAccInvRealID = G_objService.SB_MyVal(RSTmp.Fields("AccInvRealID").Value)
        lAccountId = G_objService.SB_MyVal(RSTmp.Fields("AccountId").Value)
        lInvoiceId = G_objService.SB_MyVal(RSTmp.Fields("InvoiceId").Value)
        strMakingPersonNo = G_objService.SB_MyTrim(RSTmp.Fields("MakingPersonNo").Value)
        dtMakingDate = G_objService.DB_MyDate(RSTmp.Fields("MakingDate").Value)
        RSTmp.Close()

        Exit Function
L0:
        strErrorMsg = strErrorMsg + ErrorToString()
        ' The recordset is closed here only if it was assigned and is still open, because the
        ' error may have occurred before or after the query ran.
        If Not RSTmp Is Nothing AndAlso RSTmp.State = ADODB.ObjectStateEnum.adStateOpen Then RSTmp.Close()
        Return False

    End Function

    ''' <summary>
    ''' The WHERE clause uses the current lAccInvRealID, so the object must hold a loaded or saved
    ''' row. Text goes through SB_FormatSQLString, and the date is written as a quoted yyyy-MM-dd
    ''' HH:mm:ss literal.
    ''' </summary>
    Friend Function GetUpdateSQL() As String
        Dim strSQL As String

        strSQL = "Update SvcAccInvReal Set "
        strSQL = strSQL & "AccountId=" & lAccountId & ","
        strSQL = strSQL & "InvoiceId=" & lInvoiceId & ","
        strSQL = strSQL & "MakingPersonNo='" & G_objService.SB_FormatSQLString(strMakingPersonNo) & "',"
        strSQL = strSQL & "MakingDate='" & Format(dtMakingDate, "yyyy-MM-dd HH:mm:ss") & "'"

        strSQL = strSQL & " Where AccInvRealID=" & lAccInvRealID
        Return strSQL
    End Function

    ''' <summary>
    ''' AccInvRealID is left out of the column list, so the database assigns it and SaveToDB reads
    ''' it back through DB_GetInsertID.
    ''' </summary>
    Friend Function GetInsertSQL() As String
        Dim strSQL As String
        strSQL = "Insert Into SvcAccInvReal ("
        strSQL = strSQL & "AccountId,"
        strSQL = strSQL & "InvoiceId,"
        strSQL = strSQL & "MakingPersonNo,"
        strSQL = strSQL & "MakingDate"
        strSQL = strSQL & ") Values("
        strSQL = strSQL & lAccountId & ","
        strSQL = strSQL & lInvoiceId & ","
        strSQL = strSQL & "'" & G_objService.SB_FormatSQLString(strMakingPersonNo) & "',"
        strSQL = strSQL & "'" & Format(dtMakingDate, "yyyy-MM-dd HH:mm:ss") & "'"
        strSQL = strSQL & ")"
        Return strSQL
    End Function

    ''' <summary>
    ''' Resets the object to the empty new state: status None, both foreign IDs and the key -1, an
    ''' empty person number and a date of 1900-01-01.
    ''' </summary>
    Public Sub ClearData(Optional ByVal bCopy As Boolean = False)
        lObjStatus = AWSysBase.SysConst.SysObjStatusConstants.None
        lAccInvRealID = -1
        lAccountId = -1
        lInvoiceId = -1
        strMakingPersonNo = ""
        dtMakingDate = "1900-01-01"
    End Sub

    Private Sub SetDefaultNew()
        Call ClearData()
    End Sub

    ''' <summary>
    ''' Only Old changes, becoming Changed. None stays None so the object is still inserted, and
    ''' Changed and NewFromCopy keep their state.
    ''' </summary>
    Private Sub ChangeObjStatus()
        Select Case lObjStatus
            Case AWSysBase.SysConst.SysObjStatusConstants.None '新建状态转换初始化状态
            Case AWSysBase.SysConst.SysObjStatusConstants.Changed
            Case AWSysBase.SysConst.SysObjStatusConstants.Old
                '保存后修改状态转变为修改状态.
                lObjStatus = AWSysBase.SysConst.SysObjStatusConstants.Changed
            Case AWSysBase.SysConst.SysObjStatusConstants.NewFromCopy
        End Select

    End Sub

    ''' <summary>
    ''' Construction goes through SetDefaultNew to ClearData, so every new object starts with status
    ''' None and the key -1.
    ''' </summary>
    Public Sub New()
        Call SetDefaultNew()
    End Sub

End Class
