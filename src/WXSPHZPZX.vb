' Maps one row of the WXMenuItem table, keyed by WXMenuItemID, onto an object whose properties
' mirror the row's columns. A status field drives persistence. ClearData leaves it New, LoadFromDB
' sets it to Load, and any setter that changes a value moves Load to Modified, so SaveToDB knows
' whether to insert, update or do nothing. All database work goes through G_objService, which
' SetService must supply with a connected server first. Failures return False and leave text
' readable through ErrorMessage.
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports AWSysBase.SysFileActivity
Imports System
Public Class WXSPHZPZX
    Inherits AWSysBase.SysBaseCargo
    ''' <summary>
    ''' Persistence state read by SaveToDB: New inserts, Modified updates and Load writes nothing.
    ''' Any other value, such as Copy, is rejected as an error.
    ''' </summary>
    Dim lObjStatus As AWSysBase.SysConst.SysObjStatusConstants
    ''' <summary>
    ''' Error text from failed calls. The failure paths append to it rather than replace it, and
    ''' nothing in this class resets it, so it can still hold messages from earlier calls.
    ''' </summary>
    Dim strErrorMsg As String

    'Local Variables
    Dim lWXMenuItemID As Integer
    Dim strWXMenuFolderNo As String
    Dim strItemName As String
    Dim strItemNameE As String
    Dim strItemPicURL As String
    Dim strItemPicURLList As String
    Dim strItemPicURLNote As String
    Dim lOrderIdx As Integer
    Dim strItemLink As String
    Dim lAuthFlag As Integer
    Dim litemtype As Integer
    Dim lValidFlag As Integer
    Dim strItemNote As String
    ''' <summary>
    ''' Exposed as the MenuData property and stored in the MenuData column. ClearData sets it to
    ''' 1900-01-01.
    ''' </summary>
    Dim dtCreateDate As Date

    ''' <summary>
    ''' Starts as an empty New object with key -1, so a first SaveToDB inserts.
    ''' </summary>
    Sub New()
        SetDefaultNew()
    End Sub

    ''' <summary>
    ''' Keeps the server only when it reports a live connection. On False the previous G_objService
    ''' stays in place, and every database method below uses it, so this must succeed before them.
    ''' </summary>
    Public Function SetService(ByRef objSvc As AWSysBase.SysServer) As Boolean
        If objSvc.DB_IsConnect() = True Then
            G_objService = objSvc
            Return True
        Else
            Return False
        End If
    End Function

    Public Property ObjStatus As AWSysBase.SysConst.SysObjStatusConstants
        Get
            ObjStatus = lObjStatus
        End Get
        Set(ByVal value As AWSysBase.SysConst.SysObjStatusConstants)
            ' Assigns directly without ChangeObjStatus, so a caller can force a state. For
            ' example, setting Load makes SaveToDB return True without writing anything.
            If (lObjStatus <> value) = True Then
                lObjStatus = value
            End If
        End Set
    End Property

    Public ReadOnly Property ErrorMessage As String
        Get
            ErrorMessage = strErrorMsg
        End Get
    End Property

    ''' <summary>
    ''' Unlike the other setters, this one leaves the status alone. Changing only the key keeps a
    ''' loaded object in Load, and any later UPDATE targets the new key.
    ''' </summary>
    Public Property WXMenuItemID As Integer
        Set(ByVal Value As Integer)
            lWXMenuItemID = Value
        End Set
        Get
            WXMenuItemID = lWXMenuItemID
        End Get
    End Property

    Public Property WXMenuFolderNo As String
        Set(ByVal Value As String)
            ' Every data setter follows this pattern: only a real change calls ChangeObjStatus.
            ' Assigning the same value keeps a Load object from becoming Modified and avoids a
            ' needless UPDATE.
            If strWXMenuFolderNo <> Value Then
                strWXMenuFolderNo = Value
                ChangeObjStatus()
            End If
        End Set
        Get
            WXMenuFolderNo = strWXMenuFolderNo
        End Get
    End Property

    Public Property ItemName As String
        Set(ByVal Value As String)
            If strItemName <> Value Then
                strItemName = Value
                ChangeObjStatus()
            End If
        End Set
        Get
            ItemName = strItemName
        End Get
    End Property

    Public Property ItemNameE As String
        Set(ByVal Value As String)
            If strItemNameE <> Value Then
                strItemNameE = Value
                ChangeObjStatus()
            End If
        End Set
        Get
            ItemNameE = strItemNameE
        End Get
    End Property

    Public Property ItemPicURL As String
        Set(ByVal Value As String)
            If strItemPicURL <> Value Then
                strItemPicURL = Value
                ChangeObjStatus()
            End If
        End Set
        Get
            ItemPicURL = strItemPicURL
        End Get
    End Property

    Public Property ItemPicURLList As String
        Set(ByVal Value As String)
            If strItemPicURLList <> Value Then
                strItemPicURLList = Value
                ChangeObjStatus()
            End If
        End Set
        Get
            ItemPicURLList = strItemPicURLList
        End Get
    End Property

    Public Property ItemPicURLNote As String
        Set(ByVal Value As String)
            If strItemPicURLNote <> Value Then
                strItemPicURLNote = Value
                ChangeObjStatus()
            End If
        End Set
        Get
            ItemPicURLNote = strItemPicURLNote
        End Get
    End Property

    Public Property OrderIdx As Integer
        Set(ByVal Value As Integer)
            If lOrderIdx <> Value Then
                lOrderIdx = Value
                ChangeObjStatus()
            End If
        End Set
        Get
            OrderIdx = lOrderIdx
        End Get
    End Property

    Public Property ItemLink As String
        Set(ByVal Value As String)
            If strItemLink <> Value Then
                strItemLink = Value
                ChangeObjStatus()
            End If
        End Set
        Get
            ItemLink = strItemLink
        End Get
    End Property

    Public Property AuthFlag As Integer
        Set(ByVal Value As Integer)
            If lAuthFlag <> Value Then
                lAuthFlag = Value
                ChangeObjStatus()
            End If
        End Set
        Get
            AuthFlag = lAuthFlag
        End Get
    End Property

    Public Property itemtype As Integer
        Set(ByVal Value As Integer)
            If litemtype <> Value Then
                litemtype = Value
                ChangeObjStatus()
            End If
        End Set
        Get
            itemtype = litemtype
        End Get
    End Property
    Public Property ValidFlag As Integer
        Set(ByVal Value As Integer)
            If lValidFlag <> Value Then
                lValidFlag = Value
                ChangeObjStatus()
            End If
        End Set
        Get
            ValidFlag = lValidFlag
        End Get
    End Property

    ''' <summary>
    ''' Named MenuData but backed by dtCreateDate. The comparison is on the full Date, so a change
    ''' in time of day alone also counts as a change.
    ''' </summary>
    Public Property MenuData As Date
        Set(ByVal Value As Date)
            If dtCreateDate <> Value Then
                dtCreateDate = Value
                ChangeObjStatus()
            End If
        End Set
        Get
            MenuData = dtCreateDate
        End Get
    End Property

    Public Property ItemNote As String
        Set(ByVal Value As String)
            If strItemNote <> Value Then
                strItemNote = Value
                ChangeObjStatus()
            End If
        End Set
        Get
            ItemNote = strItemNote
        End Get
    End Property

    Public Function LoadFromDB(Optional ByVal lKey As Integer = -1) As Boolean
        'On Error GoTo L1
        Dim bReturn As Boolean
        ' A negative lKey (the default -1) falls back to the current WXMenuItemID. If that is also
        ' negative, nothing is read and False returns with the fields untouched; key 0 passes this
        ' check.
        If lKey < 0 Then lKey = lWXMenuItemID
        If lKey < 0 Then Return False
        bReturn = False
        ' On success the key is adopted and status becomes Load. On failure the L1 path clears
        ' every field, so the object ends as New with key -1 rather than half-filled.
        If G_objService.DB_IsConnect = True Then
            If LoadDataFromDB(lKey) = True Then
                lWXMenuItemID = lKey
                bReturn = True
            Else
                GoTo L1
            End If
        Else
            strErrorMsg = "没有数据库联结!"
            GoTo L1
        End If

        lObjStatus = AWSysBase.SysConst.SysObjStatusConstants.SysObjStatus_Load
        Return bReturn
L1:
        ClearData()
        strErrorMsg = strErrorMsg & ErrorToString()
        Return False
    End Function

    ''' <summary>
    ''' Loads a row as a template for a new record: the fields keep the row's values, but the key
    ''' becomes -1 and status New. Example: CopyFromDB(7) then SaveToDB adds a new row with row 7's
    ''' data and takes the new ID.
    ''' </summary>
    Public Function CopyFromDB(Optional ByVal lKey As Integer = -1) As Boolean
        If lKey < 0 Then lKey = lWXMenuItemID
        If lKey < 0 Then
            Return False
        End If

        ' When row lKey is already loaded and unchanged, the database read is skipped. The key is
        ' left in place here, and the insert in SaveToDB overwrites it with the new ID.
        If lKey = lWXMenuItemID And lObjStatus = AWSysBase.SysConst.SysObjStatusConstants.SysObjStatus_Load Then
            '原对象有效，可重复使用原数据
            lObjStatus = AWSysBase.SysConst.SysObjStatusConstants.SysObjStatus_New
            Return True
        Else
            If LoadFromDB(lKey) = True Then
                lWXMenuItemID = -1
                lObjStatus = AWSysBase.SysConst.SysObjStatusConstants.SysObjStatus_New
                Return True
            Else
                Return False
            End If
        End If
    End Function

    ''' <summary>
    ''' Chooses the statement from lObjStatus and, on success, leaves the object in Load, so a
    ''' repeated call writes nothing more.
    ''' </summary>
    Public Function SaveToDB() As Boolean
        'On Error GoTo L1
        Dim strSql As String
        Dim bReturn As Boolean

        If G_objService.DB_IsConnect() = True Then
            Select Case lObjStatus
                Case AWSysBase.SysConst.SysObjStatusConstants.SysObjStatus_New
                    strSql = GetInsertSQL()
                    ' DB_GetInsertID runs the insert, and its result becomes the key. Only a value
                    ' above 0 counts as success, so 0 or a negative result goes to L1 with the key
                    ' holding that result.
                    lWXMenuItemID = G_objService.DB_GetInsertID(strSql, False)
                    If lWXMenuItemID > 0 Then
                        lObjStatus = AWSysBase.SysConst.SysObjStatusConstants.SysObjStatus_Load
                        bReturn = True
                    Else
                        strErrorMsg = "新增数据错误!"
                        GoTo L1
                    End If
                Case AWSysBase.SysConst.SysObjStatusConstants.SysObjStatus_Modified
                    strSql = GetUpdateSQL()
                    If G_objService.DB_ExecUpdateSQL(strSql, False) = True Then
                        lObjStatus = AWSysBase.SysConst.SysObjStatusConstants.SysObjStatus_Load
                        bReturn = True
                    Else
                        strErrorMsg = "更新数据错误!"
                        GoTo L1
                    End If
                Case AWSysBase.SysConst.SysObjStatusConstants.SysObjStatus_Load
                    bReturn = True
                ' Copy, or any other state, is refused rather than treated as New or Modified.
                Case Else
                    strErrorMsg = "当前对象状态错误!"
                    GoTo L1
            End Select
        Else
            strErrorMsg = "没有数据库联结!"
            GoTo L1
        End If
        Return bReturn
L1:
        strErrorMsg = strErrorMsg & ErrorToString()
        Return False
    End Function

    Public Function Delete(Optional ByVal lKey As Integer = -1) As Boolean
        'On Error GoTo L1
        Dim bReturn As Boolean
        Dim strsql As String
        ' Removes the row for lKey, defaulting to the current key. A key still negative after the
        ' fallback returns False with a prompt message and no database access.
        If lKey < 0 Then lKey = lWXMenuItemID
        If lKey < 0 Then
            bReturn = False
            strErrorMsg = "请输入编号!"
            Return bReturn
        End If
        ' Confirms the row exists before deleting it. As a side effect, when the row is this
        ' object's own, its fields are overwritten with that row's values; another key's row is
        ' read into a copy.
        If Not If(lKey = lWXMenuItemID, Me, CType(MemberwiseClone(), WXSPHZPZX)).LoadDataFromDB(lKey) Then
            strErrorMsg = "LoadDataFromDB错误!"
            Return False
        End If

        If G_objService.DB_IsConnect() = True Then
            strsql = "Delete From WXMenuItem" _
                    & " Where WXMenuItemID= " & CStr(lKey)
            ' After a successful delete the object is cleared even when lKey named a different
            ' row, so this instance ends as New with key -1. A failed delete skips ClearData and
            ' keeps the fields as loaded above.
            If G_objService.DB_ExecUpdateSQL(strsql, False) = True Then
                lObjStatus = AWSysBase.SysConst.SysObjStatusConstants.SysObjStatus_New
                bReturn = True
            Else
                strErrorMsg = "删除数据错误!"
                GoTo L1
            End If
            bReturn = True
        Else
            strErrorMsg = "没有数据库联结!"
            GoTo L1
        End If

        ClearData()
        Return bReturn
L1:
        strErrorMsg = strErrorMsg & ErrorToString()
        Return False
    End Function

    ''' <summary>
    ''' Reads one row into the fields without touching the key or status, leaving those to the
    ''' callers. Returns False, with no message set, when no row matches.
    ''' </summary>
    Private Function LoadDataFromDB(ByVal lKey As Integer) As Boolean
        'On Error GoTo L0
        Dim rsTmp As ADODB.Recordset
        Dim bReturn As Boolean
        Dim strsql As String

        ' The key is concatenated as an integer, so only the numeric text of lKey reaches the
        ' query.
        strsql = "Select * From WXMenuItem" _
                & " Where WXMenuItemID= " & CStr(lKey)
        rsTmp = G_objService.DB_ExecSelectSQL(strsql, False)
        ' The recordset is closed on both the empty path and the filled path.
        If rsTmp.EOF = True Then
            bReturn = False
            rsTmp.Close()
            Return bReturn
        End If
        bReturn = True
        ' Text columns go through SB_MyTrim, and numeric ones through SB_MyVal then CInt. These
        ' column names must match the ones written by GetInsertSQL and GetUpdateSQL.
        strWXMenuFolderNo = G_objService.SB_MyTrim(rsTmp.Fields("WXMenuFolderNo").Value)
        strItemName = G_objService.SB_MyTrim(rsTmp.Fields("ItemName").Value)
        strItemNameE = G_objService.SB_MyTrim(rsTmp.Fields("ItemNameE").Value)
        strItemPicURL = G_objService.SB_MyTrim(rsTmp.Fields("ItemPicURL").Value)
        strItemPicURLList = G_objService.SB_MyTrim(rsTmp.Fields("ItemPicURLList").Value)
        strItemPicURLNote = G_objService.SB_MyTrim(rsTmp.Fields("ItemPicURLNote").Value)
        lOrderIdx = CInt(G_objService.SB_MyVal(rsTmp.Fields("OrderIdx").Value))
        strItemLink = G_objService.SB_MyTrim(rsTmp.Fields("ItemLink").Value)
        lAuthFlag = CInt(G_objService.SB_MyVal(rsTmp.Fields("AuthFlag").Value))
        litemtype = CInt(G_objService.SB_MyVal(rsTmp.Fields("itemtype").Value))
        lValidFlag = CInt(G_objService.SB_MyVal(rsTmp.Fields("ValidFlag").Value))
        strItemNote = G_objService.SB_MyTrim(rsTmp.Fields("ItemNote").Value)
        dtCreateDate = G_objService.DB_MyDate(rsTmp.Fields("MenuData").Value)
        rsTmp.Close()
        Return bReturn
L0:
        strErrorMsg = strErrorMsg & ErrorToString()
        Return False
    End Function

    ''' <summary>
    ''' Builds an UPDATE of every column, not only the changed ones, for the row matching the
    ''' current WXMenuItemID. Text values pass through SB_FormatSQLString and are wrapped in quotes;
    ''' numbers are written bare.
    ''' </summary>
    Public Function GetUpdateSQL() As String
        Dim strsql As String

        strsql = "Update WXMenuItem Set "

        strsql = strsql & "WXMenuFolderNo ='" & G_objService.SB_FormatSQLString(strWXMenuFolderNo) & "',"
        strsql = strsql & "ItemName ='" & G_objService.SB_FormatSQLString(strItemName) & "',"
        strsql = strsql & "ItemNameE ='" & G_objService.SB_FormatSQLString(strItemNameE) & "',"
        strsql = strsql & "ItemPicURL ='" & G_objService.SB_FormatSQLString(strItemPicURL) & "',"
        strsql = strsql & "ItemPicURLList ='" & G_objService.SB_FormatSQLString(strItemPicURLList) & "',"
        strsql = strsql & "ItemPicURLNote ='" & G_objService.SB_FormatSQLString(strItemPicURLNote) & "',"
        strsql = strsql & "OrderIdx =" & CStr(lOrderIdx) & ","
        strsql = strsql & "ItemLink ='" & G_objService.SB_FormatSQLString(strItemLink) & "',"
        strsql = strsql & "AuthFlag =" & CStr(lAuthFlag) & ","
        strsql = strsql & "itemtype =" & CStr(litemtype) & ","
        strsql = strsql & "ValidFlag =" & CStr(lValidFlag) & ","
        strsql = strsql & "ItemNote ='" & G_objService.SB_FormatSQLString(strItemNote) & "',"
        ' The date uses a fixed yyyy-MM-dd HH:mm:ss pattern, so the default value is written as
        ' '1900-01-01 00:00:00'.
        strsql = strsql & "MenuData ='" & Format(dtCreateDate, "yyyy-MM-dd HH:mm:ss") & "'"
        strsql = strsql & " Where WXMenuItemID =" & CStr(lWXMenuItemID)
        GetUpdateSQL = strsql

    End Function

    ''' <summary>
    ''' Builds an INSERT without WXMenuItemID, leaving the key to the database. SaveToDB reads the
    ''' key back through DB_GetInsertID.
    ''' </summary>
    Public Function GetInsertSQL() As String
        Dim strsql As String

        strsql = "Insert Into WXMenuItem ("
        strsql = strsql & "WXMenuFolderNo,"
        strsql = strsql & "ItemName,"
        strsql = strsql & "ItemNameE,"
        strsql = strsql & "ItemPicURL,"
        strsql = strsql & "ItemPicURLList,"
        strsql = strsql & "ItemPicURLNote,"
        strsql = strsql & "OrderIdx,"
        strsql = strsql & "ItemLink,"
        strsql = strsql & "AuthFlag,"
        strsql = strsql & "itemtype,"
        strsql = strsql & "ValidFlag,"
        ' MenuData comes before ItemNote here, and the values below follow the same order. The two
        ' lists must stay aligned column for column.
        strsql = strsql & "MenuData,"
        strsql = strsql & "ItemNote"
        strsql = strsql & ") Values("

        strsql = strsql & "'" & G_objService.SB_FormatSQLString(strWXMenuFolderNo) & "',"
        strsql = strsql & "'" & G_objService.SB_FormatSQLString(strItemName) & "',"
        strsql = strsql & "'" & G_objService.SB_FormatSQLString(strItemNameE) & "',"
        strsql = strsql & "'" & G_objService.SB_FormatSQLString(strItemPicURL) & "',"
        strsql = strsql & "'" & G_objService.SB_FormatSQLString(strItemPicURLList) & "',"
        strsql = strsql & "'" & G_objService.SB_FormatSQLString(strItemPicURLNote) & "',"
        strsql = strsql & CStr(lOrderIdx) & ","
        strsql = strsql & "'" & G_objService.SB_FormatSQLString(strItemLink) & "',"
        strsql = strsql & CStr(lAuthFlag) & ","
        strsql = strsql & CStr(litemtype) & ","
        strsql = strsql & CStr(lValidFlag) & ","
        strsql = strsql & "'" & Format(dtCreateDate, "yyyy-MM-dd HH:mm:ss") & "',"
        strsql = strsql & "'" & G_objService.SB_FormatSQLString(strItemNote) & "'"
        strsql = strsql & ")"
        GetInsertSQL = strsql
    End Function

    ''' <summary>
    ''' Resets to a blank New object with key -1, so a later SaveToDB inserts. The constructor calls
    ''' it, LoadFromDB calls it on failure, and Delete calls it on success.
    ''' </summary>
    Public Sub ClearData(Optional ByVal bCopy As Boolean = False)
        lObjStatus = AWSysBase.SysConst.SysObjStatusConstants.SysObjStatus_New

        lWXMenuItemID = -1
        strWXMenuFolderNo = ""
        strItemName = ""
        strItemNameE = ""
        strItemPicURL = ""
        strItemPicURLList = ""
        strItemPicURLNote = ""
        lOrderIdx = 0
        strItemLink = ""
        lAuthFlag = 0
        litemtype = 0
        lValidFlag = 0
        strItemNote = ""
        ' The same placeholder date that GetInsertSQL writes when MenuData is never set.
        dtCreateDate = CDate("1900-01-01")
    End Sub

    Private Sub SetDefaultNew()
        ClearData()
    End Sub

    ''' <summary>
    ''' Only Load moves to Modified. New stays New so an unsaved object is still inserted, and
    ''' Modified and Copy keep their state. Example: load row 5 and set ItemName, and SaveToDB
    ''' issues an UPDATE; set ItemName on a cleared object instead, and it issues an INSERT.
    ''' </summary>
    Private Sub ChangeObjStatus()
        Select Case lObjStatus
            Case AWSysBase.SysConst.SysObjStatusConstants.SysObjStatus_New
                '不用改变
            Case AWSysBase.SysConst.SysObjStatusConstants.SysObjStatus_Modified
                '不用改动此状态
            Case AWSysBase.SysConst.SysObjStatusConstants.SysObjStatus_Load
                lObjStatus = AWSysBase.SysConst.SysObjStatusConstants.SysObjStatus_Modified
            Case AWSysBase.SysConst.SysObjStatusConstants.SysObjStatus_Copy
                '不用改变此状态
        End Select
    End Sub

End Class
