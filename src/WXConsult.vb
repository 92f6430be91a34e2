' Maps one row of the WXConsult table to an object and uses a small status machine to decide how
' it is written back. LoadFromDB reads a row through LoadDataFromDB and marks the object READ_OBJ.
' A property setter that changes a value moves an EXEC_OBJ object back to READ_OBJ. SaveToDB then
' issues an INSERT for NEW_OBJ, an UPDATE for READ_OBJ, or nothing for EXEC_OBJ. SetService must
' succeed first, because every read, write and change-log lookup goes through G_objService.
' SaveToDB and Delete return False on failure and leave the reason in ErrorMessage.
Imports AWSysBase

Public Class WXConsult
    Inherits SysBaseCargo

    '**************************************
    ' 系统参数
    '没有业务过程的请自行修改其中的程序
    '**************************************
    Dim lObjStatus As SysConst.SysObjStatusConstants
    ''' <summary>
    ''' Holds the last failure text set by SaveToDB or Delete. Nothing clears it on success, so read
    ''' it only after a False return.
    ''' </summary>
    Dim strErrorMsg As String

    '**************************************
    ' 数据成员
    '需要特别检查自动增量的成员
    '**************************************
    Dim lConsultID As Integer
    Dim strConsultname As String
    Dim strConsultTel As String
    Dim strConsultNote As String
    Dim lValidFlag As Integer
    ''' <summary>
    ''' ClearData sets both date fields to 1900-01-01, which stands for an unset date and is written
    ''' to the database as that value.
    ''' </summary>
    Dim dtConsultDate As Date
    Dim strauditperson As String
    Dim dtauditdate As Date
    Dim lauditflag As Integer
    Dim lConsulttype As Integer
    '**************************************
    ' 必须的 Sub New 适用于本对象的判断值设置
    '**************************************

    Public Sub New()
        ' Every instance starts empty, with status NEW_OBJ and ConsultID -1, so calling SaveToDB
        ' without a load inserts a new row.
        SetDefaultNew()
    End Sub

    '**************************************
    ' 设置数据库及其它API服务对象
    '**************************************

    Public Function SetService(ByRef objSvc As SysServer) As Boolean
        ' G_objService is replaced only when the new service reports a live connection. On False,
        ' any service set earlier stays in place.
        If objSvc.DB_IsConnect() = True Then
            G_objService = objSvc
            Return True
        Else
            Return False
        End If
    End Function

    '**************************************
    ' "状态" 处理, 如果是 "快照+执行", 本部分基本上无需改变
    '**************************************

    Public Property ObjStatus() As SysConst.SysObjStatusConstants
        Get
            Return lObjStatus
        End Get
        Set(ByVal value As SysConst.SysObjStatusConstants)
            ' Setting the status has no side effects, so assigning NEW_OBJ or READ_OBJ directly
            ' decides whether the next SaveToDB inserts or updates.
            If (lObjStatus = value) Then Return
            lObjStatus = value
        End Set
    End Property

    Public ReadOnly Property ErrorMessage() As String
        Get
            Return strErrorMsg
        End Get
    End Property

    '**************************************
    ' "值" 处理, ConsultID 为主键或唯一键, 如果你想自己处理唯一键时可以将 "Get ... End Get" 部分注释掉
    ' 如果自己处理唯一键, 此时的 ReadFromDB 应该是 ReadFromDB(strKey as String) 或其他你设计的参数, 
    '   但返回参数须改为 Boolean
    ' 注意在 ChangeLog 处理时用 ConsultID 还是用其他唯一键的关系
    '**************************************
    Public Property ConsultID() As Integer
        Get
            Return lConsultID
        End Get
        Set(ByVal value As Integer)
            ' Setting the key neither logs nor changes the status, yet the key decides which row
            ' GetUpdateSQL and Delete address.
            lConsultID = value

        End Set
    End Property

    '"其他" 参数处理
    Public Property Consultname() As String
        Get
            Return strConsultname
        End Get
        Set(ByVal value As String)
            '        '        ' 在需要保留 ChangeLog 的地方, 将此行改为 If strConsultname = value Then Return
            If strConsultname = value Then Return

            ' ChangeLog runs before the assignment so it still sees the old value. ChangeObjStatus
            ' then turns an EXEC_OBJ object into READ_OBJ so the next SaveToDB writes the change.
            ' An equal value returns early and leaves the status untouched. All the data setters
            ' below follow this pattern.
            ChangeLog("Consultname", strConsultname, value)
            strConsultname = value
            Me.ChangeObjStatus()
        End Set
    End Property

    Public Property ConsultTel() As String
        Get
            Return strConsultTel
        End Get
        Set(ByVal value As String)
            '        '        ' 在需要保留 ChangeLog 的地方, 将此行改为 If strConsultTel = value Then Return
            If strConsultTel = value Then Return

            ChangeLog("ConsultTel", strConsultTel, value)
            strConsultTel = value
            Me.ChangeObjStatus()
        End Set
    End Property

    Public Property ConsultNote() As String
        Get
            Return strConsultNote
        End Get
        Set(ByVal value As String)
            '        '        ' 在需要保留 ChangeLog 的地方, 将此行改为 If strConsultNote = value Then Return
            If strConsultNote = value Then Return

            ChangeLog("ConsultNote", strConsultNote, value)
            strConsultNote = value
            Me.ChangeObjStatus()
        End Set
    End Property

    Public Property ValidFlag() As Integer
        Get
            Return lValidFlag
        End Get
        Set(ByVal value As Integer)
            '        '        ' 在需要保留 ChangeLog 的地方, 将此行改为 If lValidFlag = value Then Return
            If lValidFlag = value Then Return

            ' Numbers and dates are turned into text with CStr only for the change log; the field
            ' keeps its typed value.
            ChangeLog("ValidFlag", CStr(lValidFlag), CStr(value))
            lValidFlag = value
            Me.ChangeObjStatus()
        End Set
    End Property

    Public Property ConsultDate() As Date
        Get
            Return dtConsultDate
        End Get
        Set(ByVal value As Date)
            '        '        ' 在需要保留 ChangeLog 的地方, 将此行改为 If dtConsultDate = value Then Return
            If dtConsultDate = value Then Return

            ' CStr of a Date follows the current culture, so the logged text depends on the
            ' machine's regional settings.
            ChangeLog("ConsultDate", CStr(dtConsultDate), CStr(value))
            dtConsultDate = value
            Me.ChangeObjStatus()
        End Set
    End Property

    Public Property auditperson() As String
        Get
            Return strauditperson
        End Get
        Set(ByVal value As String)
            '        '        ' 在需要保留 ChangeLog 的地方, 将此行改为 If strauditperson = value Then Return
            If strauditperson = value Then Return

            ChangeLog("auditperson", strauditperson, value)
            strauditperson = value
            Me.ChangeObjStatus()
        End Set
    End Property

    Public Property auditdate() As Date
        Get
            Return dtauditdate
        End Get
        Set(ByVal value As Date)
            '        '        ' 在需要保留 ChangeLog 的地方, 将此行改为 If dtauditdate = value Then Return
            If dtauditdate = value Then Return

            ChangeLog("auditdate", CStr(dtauditdate), CStr(value))
            dtauditdate = value
            Me.ChangeObjStatus()
        End Set
    End Property

    Public Property auditflag() As Integer
        Get
            Return lauditflag
        End Get
        Set(ByVal value As Integer)
            '        '        ' 在需要保留 ChangeLog 的地方, 将此行改为 If lauditflag = value Then Return
            If lauditflag = value Then Return

            ChangeLog("auditflag", CStr(lauditflag), CStr(value))
            lauditflag = value
            Me.ChangeObjStatus()
        End Set
    End Property

    Public Property Consulttype() As Integer
        Get
            Return lConsulttype
        End Get
        Set(ByVal value As Integer)
            '        '        ' 在需要保留 ChangeLog 的地方, 将此行改为 If lConsulttype = value Then Return
            If lConsulttype = value Then Return

            ChangeLog("Consulttype", CStr(lConsulttype), CStr(value))
            lConsulttype = value
            Me.ChangeObjStatus()
        End Set
    End Property

    '**************************************
    ' LoadFromDB,CopyFromDB,SaveToDB,Delete 主过程  Standard Procedure
    '**************************************

    '  LoadFromDB: 从数据库中加载已经存在的对象
    Public Function LoadFromDB(Optional ByVal lKey As Integer = -1) As Boolean
        ' An omitted key (-1) falls back to the object's own ConsultID. If that is also negative,
        ' as after ClearData, nothing is read. A key of 0 passes this check and is looked up.
        If lKey < 0 Then lKey = lConsultID
        If lKey < 0 Then Return False

        If LoadDataFromDB(lKey) = True Then
            ' LoadDataFromDB fills only the data fields, so the key and the READ_OBJ status are
            ' set here.
            lConsultID = lKey
            lObjStatus = SysConst.SysObjStatusConstants.READ_OBJ
            Return True
        Else
            '  不要想当然认为如果取不到Key所标记的记录就是系统错误, 错误可能发生
            ClearData()
            Return False
        End If
    End Function

    '  CopyFromDB:  从数据库中加载已经存在的对象, 但是新生成的对象
    '    本过程应该指向临时对象用
    Public Function CopyFromDB(Optional ByVal lKey As Integer = -1) As Boolean
        If lKey < 0 Then lKey = lConsultID
        If lKey < 0 Then Return False

        ' When the requested key is the object's own and the object has just been saved
        ' (EXEC_OBJ), no read takes place. Only the status switches to NEW_OBJ, and ConsultID is
        ' left as it is.
        If lKey = lConsultID And lObjStatus = SysConst.SysObjStatusConstants.EXEC_OBJ Then
            lObjStatus = SysConst.SysObjStatusConstants.NEW_OBJ
            Return True
        End If

        If LoadFromDB(lKey) = True Then
            ' After the load, the key drops to -1 and the status becomes NEW_OBJ. SaveToDB then
            ' inserts the loaded values as a new row, and ChangeLog stays silent for later edits.
            lConsultID = -1
            lObjStatus = SysConst.SysObjStatusConstants.NEW_OBJ
            Return True
        Else
            Return False
        End If
    End Function

    '  SaveToDB: 保存到数据库中
    Public Function SaveToDB() As Boolean
        Dim strSQL As String = String.Empty
        Try
            Select Case lObjStatus

                Case SysConst.SysObjStatusConstants.NEW_OBJ
                    strSQL = GetInsertSQL()
                    ' DB_GetInsertID runs the INSERT and returns the generated key. A value of 0
                    ' or less counts as failure and stays in ConsultID.
                    lConsultID = G_objService.DB_GetInsertID(strSQL, False)
                    If lConsultID > 0 Then
                        lObjStatus = SysConst.SysObjStatusConstants.EXEC_OBJ
                        Return True
                    Else
                        strErrorMsg = "新增数据错误!"
                        Return False
                    End If

                Case SysConst.SysObjStatusConstants.READ_OBJ
                    strSQL = GetUpdateSQL()
                    ' The UPDATE targets the row named by ConsultID. On success the object becomes
                    ' EXEC_OBJ, so a second SaveToDB without changes does nothing.
                    If G_objService.DB_ExecUpdateSQL(strSQL, False) = True Then
                        lObjStatus = SysConst.SysObjStatusConstants.EXEC_OBJ
                        Return True
                    Else
                        strErrorMsg = "更新数据错误!"

                        Return False

                    End If

                    ' Do nothing
                Case SysConst.SysObjStatusConstants.EXEC_OBJ
                    Return True

                ' Any other status, such as DEL_OBJ, is rejected without touching the database.
                Case Else
                    strErrorMsg = "当前对象状态错误!"
                    Return False

            End Select
        Catch e As Exception
            ' An exception while building or running the SQL becomes a False return, with the
            ' exception message as the error text.
            strErrorMsg = e.Message
            Return False
        End Try
    End Function

    '  Delete: 删除
    Public Function Delete(Optional ByVal lKey As Integer = -1) As Boolean
        Dim strSQL As String = String.Empty

        ' Same key fallback as LoadFromDB; a negative key is refused before any database access.
        If lKey < 0 Then lKey = lConsultID
        If lKey < 0 Then
            strErrorMsg = "请输入删除编号!"
            Return False
        End If

        ' LoadDataFromDB overwrites the data fields with the row about to be deleted, so a shallow
        ' copy is taken first to put them back if the DELETE fails. The load also checks that the
        ' row exists: a key with no row stops here.
        Dim objPrev As WXConsult = CType(Me.MemberwiseClone(), WXConsult)
        If LoadDataFromDB(lKey) = False Then
            strErrorMsg = "LoadDataFromDB错误!"
            Return False
        End If

        ' The key is an Integer, so concatenating it puts only digits into the statement.
        strSQL = "Delete From WXConsult" & " Where ConsultID= " & lKey

        Try
            If G_objService.DB_ExecUpdateSQL(strSQL, False) = True Then
                ' ClearData resets every field and sets the key to -1, leaving the object ready to
                ' be filled as a new record.
                lObjStatus = SysConst.SysObjStatusConstants.NEW_OBJ
                ClearData()
                Return True
            Else
                strErrorMsg = "删除数据错误!"
                RestoreFields(objPrev)
                Return False
            End If
        Catch e As Exception
            strErrorMsg = e.Message
            RestoreFields(objPrev)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Copies back only the data fields. ConsultID and the status are left alone because
    ''' LoadDataFromDB, the step being undone, does not change them.
    ''' </summary>
    Private Sub RestoreFields(ByVal objPrev As WXConsult)
        strConsultname = objPrev.strConsultname
        strConsultTel = objPrev.strConsultTel
        strConsultNote = objPrev.strConsultNote
        lValidFlag = objPrev.lValidFlag
        dtConsultDate = objPrev.dtConsultDate
        strauditperson = objPrev.strauditperson
        dtauditdate = objPrev.dtauditdate
        lauditflag = objPrev.lauditflag
        lConsulttype = objPrev.lConsulttype
    End Sub

    '**************************************
    ' 获取 SQL 语句
    '**************************************

    Private Function LoadDataFromDB(ByVal lKey As Integer) As Boolean
        Dim dtRead As DataTable

        Try

            ' Only the first returned row is used, since ConsultID is expected to match one row.
            dtRead = G_objService.DB_ExecSelectSQLTable("Select * From WXConsult Where ConsultID= " & lKey, False)

            ' 赋值
            ' 数据无效
            If dtRead Is Nothing Then Return False

            ' 数据不能正常运行
            If dtRead.Rows.Count = 0 Then Return False

            ' SB_MyTrim, SB_MyVal and DB_MyDate convert each column value before it goes into its
            ' typed field. CInt then narrows the numeric results.
            strConsultname = G_objService.SB_MyTrim(dtRead.Rows(0)("Consultname"))
            strConsultTel = G_objService.SB_MyTrim(dtRead.Rows(0)("ConsultTel"))
            strConsultNote = G_objService.SB_MyTrim(dtRead.Rows(0)("ConsultNote"))
            lValidFlag = CInt(G_objService.SB_MyVal(dtRead.Rows(0)("ValidFlag")))
            dtConsultDate = G_objService.DB_MyDate(dtRead.Rows(0)("ConsultDate"))
            strauditperson = G_objService.SB_MyTrim(dtRead.Rows(0)("auditperson"))
            dtauditdate = G_objService.DB_MyDate(dtRead.Rows(0)("auditdate"))
            lauditflag = CInt(G_objService.SB_MyVal(dtRead.Rows(0)("auditflag")))
            lConsulttype = CInt(G_objService.SB_MyVal(dtRead.Rows(0)("Consulttype")))

            Return True

        Catch e As Exception
            ' Errors go to the service's debug output, not to ErrorMessage, so callers see only a
            ' False return.
            G_objService.Sys_WriteDebug("WXConsult.LoadDataFromDB", e.Message)
            Return False
        End Try
    End Function

    Public Function GetUpdateSQL() As String
        ' Every column is rewritten, not just the changed ones. The WHERE clause uses lConsultID,
        ' so the object must hold the key of an existing row.
        Dim strSQL As String = "Update WXConsult Set "

        strSQL &= "Consultname ='" & G_objService.SB_FormatSQLString(strConsultname) & "',"
        strSQL &= "ConsultTel ='" & G_objService.SB_FormatSQLString(strConsultTel) & "',"
        strSQL &= "ConsultNote ='" & G_objService.SB_FormatSQLString(strConsultNote) & "',"
        strSQL &= "ValidFlag =" & lValidFlag & ","
        ' Dates are written as quoted text in yyyy-MM-dd HH:mm:ss form, so the ClearData default
        ' becomes '1900-01-01 00:00:00'.
        strSQL &= "ConsultDate ='" & Format(dtConsultDate, "yyyy-MM-dd HH:mm:ss") & "',"
        strSQL &= "auditperson ='" & G_objService.SB_FormatSQLString(strauditperson) & "',"
        strSQL &= "auditdate ='" & Format(dtauditdate, "yyyy-MM-dd HH:mm:ss") & "',"
        strSQL &= "auditflag =" & lauditflag & ","
        strSQL &= "Consulttype =" & lConsulttype

        strSQL &= ""
        strSQL &= " Where ConsultID =" & lConsultID

        Return strSQL
    End Function

    Public Function GetInsertSQL() As String
        Dim strSQL As String

        ' ConsultID is left out of the column list; SaveToDB gets the key back from
        ' DB_GetInsertID. The column names here and the values below must stay in the same order.
        strSQL = "Insert Into WXConsult ("
        strSQL &= "Consultname,"
        strSQL &= "ConsultTel,"
        strSQL &= "ConsultNote,"
        strSQL &= "ValidFlag,"
        strSQL &= "ConsultDate,"
        strSQL &= "auditperson,"
        strSQL &= "auditdate,"
        strSQL &= "auditflag,"
        strSQL &= "Consulttype"

        strSQL &= ") Values("
        ' Text fields pass through SB_FormatSQLString before being wrapped in single quotes, while
        ' numbers are appended bare.
        strSQL &= "'" & G_objService.SB_FormatSQLString(strConsultname) & "',"
        strSQL &= "'" & G_objService.SB_FormatSQLString(strConsultTel) & "',"
        strSQL &= "'" & G_objService.SB_FormatSQLString(strConsultNote) & "',"
        strSQL &= "" & lValidFlag & ","
        strSQL &= "'" & Format(dtConsultDate, "yyyy-MM-dd HH:mm:ss") & "',"
        strSQL &= "'" & G_objService.SB_FormatSQLString(strauditperson) & "',"
        strSQL &= "'" & Format(dtauditdate, "yyyy-MM-dd HH:mm:ss") & "',"
        strSQL &= "" & lauditflag & ","
        strSQL &= "" & lConsulttype

        strSQL &= ")"
        Return strSQL
    End Function

    '**************************************
    ' 处理单据信息
    '**************************************

    Public Sub ClearData(Optional ByVal bCopy As Boolean = False)
        ' Resets the object to NEW_OBJ with ConsultID -1, the value that LoadFromDB, CopyFromDB
        ' and Delete treat as having no key.
        lObjStatus = SysConst.SysObjStatusConstants.NEW_OBJ
        lConsultID = -1
        strConsultname = ""
        strConsultTel = ""
        strConsultNote = ""
        lValidFlag = 0
        ' CDate parses this fixed ISO-style text into the date used as the empty default.
        dtConsultDate = CDate("1900-01-01")
        strauditperson = ""
        dtauditdate = CDate("1900-01-01")
        lauditflag = 0
        lConsulttype = 0

    End Sub

    '  用于本类中处理 sub new
    Private Sub SetDefaultNew()
        ClearData()

    End Sub

    '**************************************
    ' 辅助部分
    '  如果有变量之间的运行,可在此指定
    '**************************************

    '  状态处理 (主要用于初始化时的状态变更处理, 至于值变更时的状态处理已经在各个变量中处理了
    Private Sub ChangeObjStatus()

        ' Only EXEC_OBJ moves, back to READ_OBJ, so an edit after a save is written by the next
        ' SaveToDB as an UPDATE. NEW_OBJ stays new and will still be inserted, and the other
        ' states are left as they are.
        Select Case lObjStatus
            Case SysConst.SysObjStatusConstants.NEW_OBJ
                Return
            Case SysConst.SysObjStatusConstants.READ_OBJ
                Return
            Case SysConst.SysObjStatusConstants.EXEC_OBJ
                lObjStatus = SysConst.SysObjStatusConstants.READ_OBJ
            Case SysConst.SysObjStatusConstants.DEL_OBJ
                Return
        End Select

    End Sub

    '  处理日志
    Private Sub ChangeLog(ByVal strCode As String, ByVal strOldVal As String, ByVal strNewVal As String)
        ' Objects without a stored key, such as ConsultID -1 after ClearData or CopyFromDB, are
        ' not logged, so filling in a new record produces no entries.
        If lConsultID <= 0 Then Return

        Dim strLogCode As String
        ' System value 30001 is read on every change to a stored record and matched against the
        ' field name with a substring test. For example, a value of "Consultname,auditflag" would
        ' log changes to those two fields. Old and new values go to the debug output.
        strLogCode = G_objService.DB_GetSystemValue(30001)

        If strLogCode.Contains(strCode) Then
            G_objService.Sys_WriteDebug("blCodeOld", strOldVal)
            G_objService.Sys_WriteDebug("blCodeNew", strNewVal)
        Else
            Return

        End If

    End Sub

End Class

' ****************************************************
' ConsultID AS Integer
'varchar(50)Consultname AS String
'varchar(50)ConsultTel AS String
'varchar(1000)ConsultNote AS String
'int ValidFlag AS Integer
'datetime ConsultDate AS Date
'varchar(100)auditperson AS String
'datetime auditdate AS Date
'int auditflag AS Integer
'int Consulttype AS Integer
' ****************************************************
