' Maps one row of the WXRecruit table to an object that tracks whether it is new, loaded, or
' saved, and turns that state into the matching insert or update on save. SetService must first
' receive a connected SysServer, because every read, write and log lookup goes through
' G_objService. Property setters act only on a real change. They pass the old and new values to
' ChangeLog and move a Saved object back to Loaded, so the next SaveToDB issues an update.
' LoadFromDB, CopyFromDB and Delete fall back to the object's own RecruitID when no key is passed,
' and read the row through LoadDataFromDB.
Imports AWSysBase
''' <summary>
''' G_objService, which every database method here uses, is not declared in this class; SetService
''' assigns it.
''' </summary>
Public Class WXRecruit
    Inherits SysBaseCargo
    ''' <summary>
    ''' SaveToDB branches on this value: New inserts, Loaded updates, Saved does nothing, and any
    ''' other value fails with an error message.
    ''' </summary>
    Private lObjStatus As SysConst.SysObjStatusConstants
    ''' <summary>
    ''' Only SaveToDB and Delete write this, and only on failure; a later success does not clear it,
    ''' so it can still hold an earlier message.
    ''' </summary>
    Private strErrorMsg As String
    Private strRecruitTitle As String '招聘标题 
    Private strRecruitDesc As String '招聘职位描述
    Private strRecruitRequirement As String '招聘要求
    Private dtRecruitDate As DateTime '招聘时间
    Private lValidFlag As Integer '是否有效
    Private strCreator As String '创建人
    Private dtCreateDate As DateTime '创建时间
    ''' <summary>
    ''' A value of -1 means no row yet; ClearData resets it to -1, and SaveToDB replaces it with the
    ''' ID returned by the insert.
    ''' </summary>
    Private lRecruitID As Integer '招聘编号，自增长
    Private strItemNameE As String 'org
    Private lintorder As Integer '序
    Private strRecruitDescE As String 'Role Description
    Private strRecruitRequirementE As String 'Requirement

    Public Sub New()
        ' Starts the object as New with RecruitID -1, empty strings, zero integers and 1900-01-01
        ' dates.
        Call SetDefaultNew()
    End Sub

    '设置数据连接
    Public Function SetService(ByRef objSvc As SysServer) As Boolean
        ' A server that is not connected is refused, and G_objService keeps whatever it held
        ' before.
        If objSvc.DB_IsConnect Then
            G_objService = objSvc
            Return True
        Else
            Return False
        End If
    End Function
    '----属性设置和获取-----------

    '对象状态
    Public Property ObjStatus() As SysConst.SysObjStatusConstants
        Get
            Return lObjStatus
        End Get
        Set(ByVal value As SysConst.SysObjStatusConstants)
            ' Unlike the data setters, this neither logs nor calls ChangeObjStatus, so a caller
            ' can force any state. For example, setting Loaded on a fresh object makes SaveToDB
            ' send an update with "Where RecruitID =-1".
            If lObjStatus = value Then
            Else
                lObjStatus = value
            End If
        End Set
    End Property

    '错误消息
    Public ReadOnly Property ErrorMessage() As String
        Get
            Return strErrorMsg
        End Get
    End Property
    '招聘标题 
    Public Property RecruitTitle() As String
        Get
            Return strRecruitTitle
        End Get
        Set(ByVal value As String)
            ' Equal values return with no log and no status change. On a change, ChangeLog must
            ' run before the assignment so it still sees the old value; ChangeObjStatus runs last.
            If strRecruitTitle = value Then
            Else
                Call ChangeLog("RecruitTitle", strRecruitTitle, value)
                strRecruitTitle = value
                Call ChangeObjStatus()
            End If
        End Set
    End Property
    '招聘职位描述
    Public Property RecruitDesc() As String
        Get
            Return strRecruitDesc
        End Get
        Set(ByVal value As String)
            If strRecruitDesc = value Then
            Else
                Call ChangeLog("RecruitDesc", strRecruitDesc, value)
                strRecruitDesc = value
                Call ChangeObjStatus()
            End If
        End Set
    End Property
    '招聘要求
    Public Property RecruitRequirement() As String
        Get
            Return strRecruitRequirement
        End Get
        Set(ByVal value As String)
            If strRecruitRequirement = value Then
            Else
                Call ChangeLog("RecruitRequirement", strRecruitRequirement, value)
                strRecruitRequirement = value
                Call ChangeObjStatus()
            End If
        End Set
    End Property
    '招聘时间
    Public Property RecruitDate() As DateTime
        Get
            Return dtRecruitDate
        End Get
        Set(ByVal value As DateTime)
            If dtRecruitDate = value Then
            Else
                ' ChangeLog takes strings, so both dates are converted to text implicitly before
                ' being logged.
                Call ChangeLog("RecruitDate", dtRecruitDate, value)
                dtRecruitDate = value
                Call ChangeObjStatus()
            End If
        End Set
    End Property
    '是否有效
    Public Property ValidFlag() As Integer
        Get
            Return lValidFlag
        End Get
        Set(ByVal value As Integer)
            If lValidFlag = value Then
            Else
                ' The integers are likewise converted to strings for ChangeLog.
                Call ChangeLog("ValidFlag", lValidFlag, value)
                lValidFlag = value
                Call ChangeObjStatus()
            End If
        End Set
    End Property
    '创建人
    Public Property Creator() As String
        Get
            Return strCreator
        End Get
        Set(ByVal value As String)
            If strCreator = value Then
            Else
                Call ChangeLog("Creator", strCreator, value)
                strCreator = value
                Call ChangeObjStatus()
            End If
        End Set
    End Property
    '创建时间
    Public Property CreateDate() As DateTime
        Get
            Return dtCreateDate
        End Get
        Set(ByVal value As DateTime)
            If dtCreateDate = value Then
            Else
                Call ChangeLog("CreateDate", dtCreateDate, value)
                dtCreateDate = value
                Call ChangeObjStatus()
            End If
        End Set
    End Property
    '招聘编号，自增长
    Public Property RecruitID() As Integer
        Get
            Return lRecruitID
        End Get
        Set(ByVal value As Integer)
            ' The key setter bypasses ChangeLog and ChangeObjStatus. A Saved object whose key is
            ' changed stays Saved, so SaveToDB writes nothing; a Loaded one updates the row with
            ' the new key.
            lRecruitID = value
        End Set
    End Property
    'org
    Public Property ItemNameE() As String
        Get
            Return strItemNameE
        End Get
        Set(ByVal value As String)
            If strItemNameE = value Then
            Else
                Call ChangeLog("ItemNameE", strItemNameE, value)
                strItemNameE = value
                Call ChangeObjStatus()
            End If
        End Set
    End Property
    '序
    Public Property intorder() As Integer
        Get
            Return lintorder
        End Get
        Set(ByVal value As Integer)
            If lintorder = value Then
            Else
                Call ChangeLog("intorder", lintorder, value)
                lintorder = value
                Call ChangeObjStatus()
            End If
        End Set
    End Property
    'Role Description
    Public Property RecruitDescE() As String
        Get
            Return strRecruitDescE
        End Get
        Set(ByVal value As String)
            If strRecruitDescE = value Then
            Else
                Call ChangeLog("RecruitDescE", strRecruitDescE, value)
                strRecruitDescE = value
                Call ChangeObjStatus()
            End If
        End Set
    End Property
    'Requirement
    Public Property RecruitRequirementE() As String
        Get
            Return strRecruitRequirementE
        End Get
        Set(ByVal value As String)
            If strRecruitRequirementE = value Then
            Else
                Call ChangeLog("RecruitRequirementE", strRecruitRequirementE, value)
                strRecruitRequirementE = value
                Call ChangeObjStatus()
            End If
        End Set
    End Property


    '——————数据库访问函数，数据库访问，读入数据，写入数据，更新数据，删除数据—————

    '从数据库中读入对象数据 
    Public Function LoadFromDB(Optional ByVal lKey As Integer = -1) As Boolean
        ' -1 means "use my own ID". On a fresh object both values are -1, so this returns False
        ' without querying the database.
        If lKey < 0 Then lKey = lRecruitID
        If lKey < 0 Then Return False

        ' On success the key is adopted and the state becomes Loaded. On failure ClearData wipes
        ' every field, including any that LoadDataFromDB had set before it failed.
        If LoadDataFromDB(lKey) Then
            lRecruitID = lKey
            lObjStatus = SysConst.SysObjStatusConstants.lObjStatusLoaded
            LoadFromDB = True
        Else
            Call ClearData()
            LoadFromDB = False
        End If

    End Function

    '根据数据从数据库中复制一份，需要保存到数据库 
    Public Function CopyFromDB(Optional ByVal lKey As Integer = -1) As Boolean
        If lKey < 0 Then lKey = lRecruitID
        If lKey < 0 Then Return False

        ' If the object already holds the saved row, nothing is reread: switching to New makes the
        ' next SaveToDB insert the in-memory values as a new row. The old ID stays in lRecruitID
        ' until that insert replaces it.
        If lKey = lRecruitID And lObjStatus = SysConst.SysObjStatusConstants.lObjStatusSaved Then
            lObjStatus = SysConst.SysObjStatusConstants.lObjStatusNew

            Return True
        End If
        ' Otherwise the row is loaded and the ID dropped to -1, making a New copy. If the load
        ' fails, LoadFromDB has already cleared the object.
        If Me.LoadFromDB(lKey) Then
            lRecruitID = -1
            lObjStatus = SysConst.SysObjStatusConstants.lObjStatusNew

            Return True
        End If
        Return False
    End Function

    '保存数据到DB
    Public Function SaveToDB() As Boolean
        Dim strSQL As String = String.Empty

        Try
            Select Case lObjStatus
                Case SysConst.SysObjStatusConstants.lObjStatusNew
                    strSQL = GetInsertSQL()
                    ' The returned ID is stored even when it is 0 or less. That value counts as a
                    ' failure, leaves the state New, and lets a retry insert again.
                    lRecruitID = G_objService.DB_GetInsertID(strSQL, False)
                    If lRecruitID > 0 Then
                        lObjStatus = SysConst.SysObjStatusConstants.lObjStatusSaved
                        Return True
                    Else
                        strErrorMsg = "新增数据错误!"
                        Return False
                    End If
                Case SysConst.SysObjStatusConstants.lObjStatusLoaded
                    ' The update's Where clause uses lRecruitID, so the row written is the one
                    ' whose key is currently held.
                    strSQL = GetUpdateSQL()
                    If (G_objService.DB_ExecUpdateSQL(strSQL, False) = True) Then
                        lObjStatus = SysConst.SysObjStatusConstants.lObjStatusSaved
                        Return True
                    Else
                        strErrorMsg = "更新数据错误!"
                        Return False
                    End If
                ' Saved means no setter has changed anything since the last save, so no SQL is
                ' sent.
                Case SysConst.SysObjStatusConstants.lObjStatusSaved
                    Return True
                Case Else
                    strErrorMsg = "当前对象状态错误!"
                    Return False
            End Select
        Catch ex As Exception
            strErrorMsg = ex.Message
            Return False
        End Try
    End Function

    '删除DB中对象数据，并清除对象 
    Public Function Delete(Optional ByVal lKey As Integer = -1) As Boolean
        Dim strSQL As String = String.Empty

        ' As in LoadFromDB, a missing key falls back to the object's own ID, and a negative result
        ' is rejected before any query.
        If lKey < 0 Then lKey = lRecruitID
        If lKey < 0 Then
            strErrorMsg = "请输入删除编号!"
            Return False
        Else

            ' Loading first makes a missing row fail before the delete. The object's own row
            ' overwrites the in-memory fields with the stored values, even if the delete then
            ' fails; another key's row is read into a copy, so this object's fields stay as they were.
            If If(lKey = lRecruitID, Me, CType(MemberwiseClone(), WXRecruit)).LoadDataFromDB(lKey) = False Then
                strErrorMsg = "LoadDataFromDB错误!"
                Return False
            Else
                ' lKey is an Integer, so the concatenation yields a bare numeric literal.
                strSQL = "Delete From WXRecruit Where RecruitID= " & lKey
                Try
                    If (G_objService.DB_ExecUpdateSQL(strSQL, False) = True) Then
                        ' The object is cleared even when a different key was deleted, so deleting
                        ' another row also wipes this object's fields and ID.
                        lObjStatus = SysConst.SysObjStatusConstants.lObjStatusNew
                        Call ClearData()
                        Return True
                    Else
                        strErrorMsg = "删除数据错误!"
                        Return False
                    End If
                Catch ex As Exception
                    strErrorMsg = ex.Message
                    Return False
                End Try
            End If
        End If
    End Function

    '根据关键字段读入数据 
    Private Function LoadDataFromDB(ByVal lKey As Integer) As Boolean
        Dim dtTable As DataTable

        Try
            ' Only the first returned row is read; both Nothing and an empty result mean "not
            ' found".
            dtTable = G_objService.DB_ExecSelectSQLTable("Select * From WXRecruit Where RecruitID= " & lKey, False)
            If (dtTable Is Nothing) Then
                Return False
            End If
            If (dtTable.Rows.Count = 0) Then
                Return False
            End If

            ' Fields are overwritten one at a time, so an exception partway through leaves earlier
            ' fields holding the new row's values.
            strRecruitTitle = G_objService.SB_MyTrim(dtTable.Rows(0)("RecruitTitle"))
            strRecruitDesc = G_objService.SB_MyTrim(dtTable.Rows(0)("RecruitDesc"))
            strRecruitRequirement = G_objService.SB_MyTrim(dtTable.Rows(0)("RecruitRequirement"))
            dtRecruitDate = G_objService.DB_MyDate(dtTable.Rows(0)("RecruitDate"))
            lValidFlag = CInt(G_objService.SB_MyVal(dtTable.Rows(0)("ValidFlag")))
            strCreator = G_objService.SB_MyTrim(dtTable.Rows(0)("Creator"))
            dtCreateDate = G_objService.DB_MyDate(dtTable.Rows(0)("CreateDate"))
            strItemNameE = G_objService.SB_MyTrim(dtTable.Rows(0)("ItemNameE"))
            lintorder = CInt(G_objService.SB_MyVal(dtTable.Rows(0)("intorder")))
            strRecruitDescE = G_objService.SB_MyTrim(dtTable.Rows(0)("RecruitDescE"))
            strRecruitRequirementE = G_objService.SB_MyTrim(dtTable.Rows(0)("RecruitRequirementE"))
            LoadDataFromDB = True
        Catch ex As Exception
            ' The cause is only written to the debug log; strErrorMsg is not set, so callers just
            ' see False.
            G_objService.Sys_WriteDebug("WXRecruit.LoadDataFromDB", ex.Message)
            Return False
        End Try
    End Function

    '获取更新数据语句 
    Public Function GetUpdateSQL() As String
        ' Strings go through SB_FormatSQLString, dates are written as yyyy-MM-dd HH:mm:ss text,
        ' and integers are written bare. RecruitID is used only in the Where clause.
        Dim strSQL As String = "Update WXRecruit Set "
        strSQL &= "RecruitTitle ='" & G_objService.SB_FormatSQLString(strRecruitTitle) & "',"
        strSQL &= "RecruitDesc ='" & G_objService.SB_FormatSQLString(strRecruitDesc) & "',"
        strSQL &= "RecruitRequirement ='" & G_objService.SB_FormatSQLString(strRecruitRequirement) & "',"
        strSQL &= "RecruitDate ='" & Format(dtRecruitDate, "yyyy-MM-dd HH:mm:ss") & "',"
        strSQL &= "ValidFlag =" & lValidFlag & ","
        strSQL &= "Creator ='" & G_objService.SB_FormatSQLString(strCreator) & "',"
        strSQL &= "CreateDate ='" & Format(dtCreateDate, "yyyy-MM-dd HH:mm:ss") & "',"
        strSQL &= "ItemNameE ='" & G_objService.SB_FormatSQLString(strItemNameE) & "',"
        strSQL &= "intorder =" & lintorder & ","
        strSQL &= "RecruitDescE ='" & G_objService.SB_FormatSQLString(strRecruitDescE) & "',"
        strSQL &= "RecruitRequirementE ='" & G_objService.SB_FormatSQLString(strRecruitRequirementE) & "'"
        strSQL &= " Where RecruitID =" & lRecruitID
        Return strSQL
    End Function


    '获取插入数据语句
    Public Function GetInsertSQL() As String
        ' RecruitID is not inserted; SaveToDB obtains it from DB_GetInsertID.
        Dim strSQL As String = "Insert Into WXRecruit ("
        strSQL &= "RecruitTitle,"
        strSQL &= "RecruitDesc,"
        strSQL &= "RecruitRequirement,"
        strSQL &= "RecruitDate,"
        strSQL &= "ValidFlag,"
        strSQL &= "Creator,"
        strSQL &= "CreateDate,"
        strSQL &= "ItemNameE,"
        strSQL &= "intorder,"
        strSQL &= "RecruitDescE,"
        strSQL &= "RecruitRequirementE"
        ' The values below must follow the same order as the column list above.
        strSQL &= ") Values("
        strSQL &= "'" & G_objService.SB_FormatSQLString(strRecruitTitle) & "',"
        strSQL &= "'" & G_objService.SB_FormatSQLString(strRecruitDesc) & "',"
        strSQL &= "'" & G_objService.SB_FormatSQLString(strRecruitRequirement) & "',"
        strSQL &= "'" & Format(dtRecruitDate, "yyyy-MM-dd HH:mm:ss") & "',"
        strSQL &= "" & lValidFlag & ","
        strSQL &= "'" & G_objService.SB_FormatSQLString(strCreator) & "',"
        strSQL &= "'" & Format(dtCreateDate, "yyyy-MM-dd HH:mm:ss") & "',"
        strSQL &= "'" & G_objService.SB_FormatSQLString(strItemNameE) & "',"
        strSQL &= "" & lintorder & ","
        strSQL &= "'" & G_objService.SB_FormatSQLString(strRecruitDescE) & "',"
        strSQL &= "'" & G_objService.SB_FormatSQLString(strRecruitRequirementE) & "'"
        strSQL &= ")"
        Return strSQL
    End Function

    '——————数据库访问函数，数据库访问，读入数据，写入数据，更新数据，删除数据—————

    '清空所有数据 
    Public Sub ClearData(Optional ByVal bCopy As Boolean = False)
        lObjStatus = SysConst.SysObjStatusConstants.lObjStatusNew
        strRecruitTitle = ""
        strRecruitDesc = ""
        strRecruitRequirement = ""
        ' 1900-01-01 stands for "no date", and an insert writes it as-is if the property was never
        ' set.
        dtRecruitDate = CDate("1900-01-01")
        ' Nothing assigned to an Integer gives 0.
        lValidFlag = Nothing
        strCreator = ""
        dtCreateDate = CDate("1900-01-01")
        lRecruitID = -1
        strItemNameE = ""
        lintorder = Nothing
        strRecruitDescE = ""
        strRecruitRequirementE = ""
    End Sub

    '设置默认值 
    Private Sub SetDefaultNew()
        Call ClearData()
    End Sub

    '设置对象状况
    Private Sub ChangeObjStatus()
        ' Only Saved changes, moving to Loaded so the edit is saved as an update. A New object
        ' stays New and will still insert; Loaded and Del are left unchanged.
        Select Case lObjStatus
            Case SysConst.SysObjStatusConstants.lObjStatusNew
            Case SysConst.SysObjStatusConstants.lObjStatusLoaded
            Case SysConst.SysObjStatusConstants.lObjStatusSaved
                lObjStatus = SysConst.SysObjStatusConstants.lObjStatusLoaded
            Case SysConst.SysObjStatusConstants.lObjStatusDel
        End Select
    End Sub

    '写日志
    Private Sub ChangeLog(ByVal strCode As String, ByVal strOldVal As String, ByVal strNewVal As String)
        ' Objects without a positive ID are skipped, so edits to an object that has not been saved
        ' or loaded are never logged.
        If lRecruitID <= 0 Then Exit Sub

        ' Each logged change costs one extra database lookup. The test is a substring match, so
        ' "RecruitDesc" also matches text containing "RecruitDescE".
        Dim strCodes As String = G_objService.DB_GetSystemValue(30001)
        If (Not strCodes.Contains(strCode)) Then Exit Sub
        ' The old and new values are written as two separate debug entries, and the property name
        ' itself is not recorded.
        G_objService.Sys_WriteDebug("blCodeOld", strOldVal)
        G_objService.Sys_WriteDebug("blCodeNew", strNewVal)


    End Sub

End Class
